Imports System.IO

''' <summary>
''' A profile's shared settings, with the machine's profiles in a ProgramData folder of the test's own.
''' </summary>
Public Class SharedSettingsTests

    <Fact>
    Public Sub SavedProfileLoadsBack()
        ' ProgramData is pointed at a unique temporary folder, so profiles are written there and
        ' not to the machine's own folder.
        Dim programData As String = Path.Combine(Path.GetTempPath(), "common5-" & Guid.NewGuid().ToString("N"))
        ' The old value is kept so that Finally can restore it for later tests in the same
        ' process.
        Dim previous As String = Environment.GetEnvironmentVariable("ProgramData")
        Environment.SetEnvironmentVariable("ProgramData", programData)
        Try
            Dim saved As New SharedSettings With {.ProfileName = "Studio", .LocationId = 7}
            With saved.FileLocations
                .SqlConnectionSettings = New SqlConnectionSettings("Data Source=127.0.0.1,1433")
                .Data = Path.Combine(programData, "Data")
                .Media = Path.Combine(programData, "Media")
                .AdditionalMediaLocations.Add(New SharedSettings.MediaLocation With {.Path = Path.Combine(programData, "More")})
            End With
            ' SaveProfile returns True once the profile has been written.
            Assert.True(saved.SaveProfile())

            Dim loaded As New SharedSettings
            ' Loading by the saved profile name, with no reporting flags, gives Loaded.
            Assert.Equal(SharedSettings.LoadSettingsResultEnum.Loaded, loaded.LoadProfile("Studio", False, SharedSettings.LoadProfileReportingLevelFlags.None))
            Assert.Equal(7, loaded.LocationId)
            With loaded.FileLocations
                Assert.Equal("127.0.0.1,1433", .SqlConnectionSettings.ServerNameInstance)
                ' Users was never set before saving; on load it is derived as the Users folder
                ' under Data.
                Assert.Equal(Path.Combine(programData, "Data", "Users"), .Users)
                Assert.Equal(Path.Combine(programData, "Media"), .Media)
                Assert.Equal(Path.Combine(programData, "More"), Assert.Single(.AdditionalMediaLocations).Path)
            End With
            ' ReadAllProfiles with the MyAppData flag finds exactly the one profile saved under
            ' the redirected folder.
            Assert.Equal("Studio", Assert.Single(Profiles.ReadAllProfiles(ProfileDescription.LocationTypeFlags.MyAppData)).Caption)
        Finally
            Environment.SetEnvironmentVariable("ProgramData", previous)
            ' Deletes the temporary folder together with everything the profile wrote into it.
            Directory.Delete(programData, True)
        End Try
    End Sub

End Class

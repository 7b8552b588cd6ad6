''' <summary>
''' A user's Myriad permissions, kept in the directory's permissions, and preferences, kept in the
''' user's folder, as 006 saves and reads them at logout and login.
''' </summary>
Public Class UserPreferencesTests

    ''' <summary>
    ''' Round-trips a user's Myriad permissions and preferences. SyncMyriadPermissionsToPermissions
    ''' writes the permissions into a Contact's permissions before CloneInto copies the contact into
    ''' a MyriadUser, and FillMyriadPermissions rebuilds MyriadPermissions from that copy.
    ''' Preferences are loaded for the login from a temporary users folder, changed and saved, then
    ''' loaded again as a new instance by login name and compared. Preferences never set are checked
    ''' against the defaults passed in.
    ''' </summary>
    <Fact>
    Public Sub AUsersPermissionsAndPreferencesAreSavedAndReloaded()
        Dim permissions As New MyriadPermissions
        permissions.General.CanEditScheduleClocks = True
        permissions.MediaItems.PersonalMediaRangeStartId = 500
        permissions.MediaItems.PersonalMediaRangeEndId = 599
        Dim contact As New Contact With {.LoginName = "anna"}
        permissions.SyncMyriadPermissionsToPermissions(contact.Permissions)
        Dim user As New MyriadUser
        contact.CloneInto(user)
        user.FillMyriadPermissions()
        Assert.True(user.MyriadPermissions.General.CanEditScheduleClocks)
        ' A permission that was never set stays False after the round trip.
        Assert.False(user.MyriadPermissions.General.CanEditApplicationSettings)
        Assert.Equal(500, user.MyriadPermissions.MediaItems.PersonalMediaRangeStartId)
        Assert.Equal(599, user.MyriadPermissions.MediaItems.PersonalMediaRangeEndId)

        Dim users As String = Path.Combine(Path.GetTempPath(), "users-" & Guid.NewGuid().ToString("N"))
        Try
            user.Preferences = Preferences.LoadUserPreferences(user.LoginName, users, True)
            With user.Preferences
                .Layout.ShowLargeTabHeaders = True
                .Layout.SelectedLayoutNames("STUDIO1.Playout") = "Studio"
                .Recorders.LevelTriggerPercent = 12.5F
                ' The second argument is the value returned when the key is absent, as the read of
                ' InsertSilenceDuration with 1.5 shows below.
                .SmoothEdit.CustomPreference("AmplifyPercentage", 100) = 150
                Assert.True(.SavePreferences(True))
            End With

            Dim reloaded As Preferences = Preferences.LoadUserPreferences("anna", users, True)
            ' Each user's preferences sit in a subfolder of the users folder named by login name,
            ' here "anna".
            Assert.Equal(Path.Combine(users, "anna"), reloaded.BaseDirectory)
            Assert.True(reloaded.Layout.ShowLargeTabHeaders)
            Assert.Equal("Studio", reloaded.Layout.SelectedLayoutNames("STUDIO1.Playout"))
            Assert.Equal(12.5F, reloaded.Recorders.LevelTriggerPercent)
            Assert.Equal(150, reloaded.SmoothEdit.CustomPreference("AmplifyPercentage", 100))
            Assert.Equal(1.5F, reloaded.SmoothEdit.CustomPreference("InsertSilenceDuration", 1.5F))
        Finally
            ' The whole temporary folder is removed even when an assertion fails.
            Directory.Delete(users, True)
        End Try
    End Sub

End Class

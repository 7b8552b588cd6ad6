Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports Microsoft.Win32

''' <summary>
''' 006's PlayoutSettings in a ProgramData folder of the test's own: the profile's XML, and the
''' legacy registry profile read when no XML exists yet (HKLM is the test run's own store).
''' </summary>
Public Class PlayoutSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder with a
    ''' unique name.
    ''' </summary>
    Private ReadOnly _ProgramData As String = Path.Combine(Path.GetTempPath(), "playout5-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _PreviousProgramData As String = Environment.GetEnvironmentVariable("ProgramData")

    Public Sub New()
        ' PlayoutSettings finds its profile folder through this variable; Dispose puts the
        ' previous value back and deletes the folder.
        Environment.SetEnvironmentVariable("ProgramData", _ProgramData)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("ProgramData", _PreviousProgramData)
        If Directory.Exists(_ProgramData) Then Directory.Delete(_ProgramData, True)
    End Sub

    <Fact>
    Public Sub SavedProfileKeepsEverySection()
        Dim saved As New PlayoutSettings
        ' Loading a profile name that has no file yet still succeeds, giving defaults that are
        ' then changed and saved.
        Assert.True(saved.LoadProfile("Studio", False))
        With saved
            .MediaEngineConnection.MediaEngineType = MediaEngine.PlayerTypeEnum.Remote
            .MediaEngineConnection.RemoteEngineAddress = "studio2:9191"
            .Directory.AttemptAutoLoginOnStartup = True
            .Directory.AllowCustomisation = False
            .Directory.RememberLastLoginName = True
            .Mixer.MixerType = PlayoutSettings.MixerTypeEnum.AEQ
            .Mixer.Connection = "127.0.0.1:3000"
            .Mixer.Behaviour.RecuePlayersOnButtonPress = True
            .SmartInfo.DownloadItemInformation = True
            .HardwareDeviceConnections.Add(2, New HardwareManagerBase.DeviceConnection With {.ServerAddress = "hw1", .ServerPort = 12600, .DeviceReference = 4, .Description = "Desk"})
            Dim line As New HardwareManagerBase.LineAssignment(HardwareManager.GetHardwareActionClass(HardwareManagerBase.LineAssignmentTypeEnum.Player)) With {.Description = "Fader 1"}
            line.Address.AddressString = New HardwareManagerBase.LineAddress(2, 5).AddressString
            .HardwareLineAssignments.Add(line)
        End With
        Assert.True(saved.SaveProfile())

        ' A fresh instance reads only what SaveProfile wrote, so every assert below checks the
        ' save-and-load round trip of one section.
        Dim loaded As New PlayoutSettings
        Assert.True(loaded.LoadProfile("Studio", False))
        With loaded
            Assert.Equal(MediaEngine.PlayerTypeEnum.Remote, .MediaEngineConnection.MediaEngineType)
            Assert.Equal("studio2:9191", .MediaEngineConnection.RemoteEngineAddress)
            Assert.True(.Directory.AttemptAutoLoginOnStartup)
            Assert.False(.Directory.AllowCustomisation)
            Assert.True(.Directory.RememberLastLoginName)
            Assert.Equal(PlayoutSettings.MixerTypeEnum.AEQ, .Mixer.MixerType)
            Assert.Equal("127.0.0.1:3000", .Mixer.Connection)
            Assert.True(.Mixer.Behaviour.RecuePlayersOnButtonPress)
            Assert.True(.SmartInfo.DownloadItemInformation)
            Dim device = .HardwareDeviceConnections(2)
            ' The numbers are compared as strings so that one Assert.Equal covers all four fields.
            Assert.Equal({"hw1", "12600", "4", "Desk"}, {device.ServerAddress, CStr(device.ServerPort), CStr(device.DeviceReference), device.Description})
            Dim loadedLine = Assert.Single(.HardwareLineAssignments)
            Assert.Equal("Fader 1", loadedLine.Description)
            Assert.Equal(5, loadedLine.Address.LineIndex)
            ' The kind of assignment is restored from the saved file, not just the description and
            ' address.
            Assert.IsAssignableFrom(HardwareManager.GetHardwareActionClass(HardwareManagerBase.LineAssignmentTypeEnum.Player).GetType, loadedLine.Assignment)
        End With
    End Sub

    <Fact>
    Public Sub LegacyRegistryProfileIsImported()
        LicensingTestSetup.UseTestRegistry()
        ' A random suffix ensures no profile file exists yet, so LoadProfile has to take the
        ' registry path.
        Dim profileKey As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\Legacy" & Guid.NewGuid().ToString("N")
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(profileKey & "\Directory")
            key.SetValue("Startup.AttemptAutoLogin", 1, RegistryValueKind.DWord)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(profileKey & "\General")
            key.SetValue("AllowUsersToCustomise", 0, RegistryValueKind.DWord)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(profileKey & "\MixerInterface")
            key.SetValue("Type", 1, RegistryValueKind.DWord)
            key.SetValue("RecueOnButton", 1, RegistryValueKind.DWord)
            key.SetValue("RestorePreviewOnFaderClose", 0, RegistryValueKind.DWord)
        End Using
        Try
            Dim settings As New PlayoutSettings
            ' The profile name passed in is the last segment of the registry key's path.
            Assert.True(settings.LoadProfile(profileKey.Split("\"c).Last, False))
            With settings
                Assert.True(.Directory.AttemptAutoLoginOnStartup)
                Assert.False(.Directory.AllowCustomisation)
                ' OnlyLoggedInUsersCanQuit and RecuePreviewPlayersOnButtonPress were not written
                ' to the registry, yet both come out True after the import.
                Assert.True(.Directory.OnlyLoggedInUsersCanQuit)
                ' A registry Type of 1 comes out as the SRM mixer.
                Assert.Equal(PlayoutSettings.MixerTypeEnum.SRM, .Mixer.MixerType)
                Assert.True(.Mixer.Behaviour.RecuePlayersOnButtonPress)
                Assert.False(.Mixer.Behaviour.RestorePreviewOnFaderClose)
                Assert.True(.Mixer.Behaviour.RecuePreviewPlayersOnButtonPress)
            End With
            ' The import is kept in the profile's file: the next load reads it, with the same Guid.
            Registry.LocalMachine.DeleteSubKeyTree(profileKey & "\MixerInterface")
            Dim again As New PlayoutSettings
            Assert.True(again.LoadProfile(settings.ProfileName, False))
            ' Had the second load read the registry again, the deleted MixerInterface key could
            ' not have supplied SRM, so the type and the matching Guid show that it read the
            ' profile's file.
            Assert.Equal({settings.Guid.ToString(), "SRM"}, {again.Guid.ToString(), again.Mixer.MixerType.ToString()})
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(profileKey)
        End Try
    End Sub

End Class

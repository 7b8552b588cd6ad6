Imports System.IO

''' <summary>
''' A profile's playout settings, with the profiles in a ProgramData folder of the test's own.
''' </summary>
Public Class PlayoutSettingsCoreTests

    ''' <summary>
    ''' Adds one section of its own, as the program's settings class does.
    ''' </summary>
    Private Class ProgramSettings
        Inherits PlayoutSettingsCore

        ''' <summary>
        ''' Starts empty, the same value ReadSettingFromXml is given as its fallback below, so a
        ''' profile without the mixer element loads back as empty.
        ''' </summary>
        Public Property MixerConnection As String = ""

        ''' <summary>
        ''' Reads the connection from mixer/connection of the loaded document; the round trip below
        ''' works only while this path matches the one StoreSettingsIntoXML writes.
        ''' </summary>
        Protected Overrides Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
            MixerConnection = XmlFn.ReadSettingFromXml(xDoc, "./mixer/connection", "")
            Return True
        End Function

        ''' <summary>
        ''' Gets or creates a "mixer" element on the settings element and adds a "connection" child
        ''' to it, which is the path LoadSettingsFromXML reads back.
        ''' </summary>
        Protected Overrides Function StoreSettingsIntoXML(xml As XElement) As Boolean
            XmlFn.GetOrCreateElement(xml, "mixer").Add(XmlFn.ToXElement(MixerConnection, "connection"))
            Return True
        End Function
    End Class

    <Fact>
    Public Sub SavedProfileLoadsBack()
        ' A new GUID-named folder on each run keeps profiles from other runs out of the load, and
        ' the Finally can delete everything the test wrote.
        Dim programData As String = Path.Combine(Path.GetTempPath(), "playoutcore5-" & Guid.NewGuid().ToString("N"))
        ' Environment variables are process-wide, so the earlier value is kept here and put back
        ' in the Finally.
        Dim previous As String = Environment.GetEnvironmentVariable("ProgramData")
        Environment.SetEnvironmentVariable("ProgramData", programData)
        Try
            ' These values are set before LoadProfile, and the reloaded copy still has them, so
            ' loading a profile that does not exist yet keeps them and the save writes them.
            Dim saved As New ProgramSettings With {.MixerConnection = "127.0.0.1:2600", .LastDatabase = "Radio", .LastStationId = 3, .MultiStationEnabled = True}
            Assert.True(saved.LoadProfile("Studio", False))
            With saved
                ' Each setting changed here is checked after the reload, so the test fails if any
                ' of these sections is dropped on save or on load.
                .Startup.AutoOpenStation = PlayoutSettingsCore.OpenOnStartupEnum.OnlyOpenThisStation
                .Startup.InitialStationId = 3
                .MultiStation.Stations.Add(New MultiStation.MultiStationSettings With {.StationId = 3, .MediaEngineMode = MultiStation.MediaEngineModeEnum.Dedicated})
                .Connections.CmdProcessorTcpListenerEnabled = True
                .Connections.CmdProcessorTcpListenerPort = 6950
                .Connections.ServerMessageTimeout = TimeSpan.FromSeconds(42)
                .Connections.XKeysButtonSafetyMode = PlayoutSettingsCore.ButtonsSafetyModeEnum.AllSafetyOff
                .Keyboard.UseLegacyPlayerShortcuts = True
                .Logging.LogGoPressesInDirectory = True
                .AudioEditor.EditorFilename = "C:\Editors\editor.exe"
                .AudioEditor.PriorityClass = ProcessPriorityClass.AboveNormal
                .AudioEditor.UseTemporaryFilesPath = True
            End With
            Assert.True(saved.SaveProfile())
            ' LastQaeWasRunning is Shared and set only after the save; it must still be True once
            ' the second instance has loaded the profile.
            PlayoutSettingsCore.LastQaeWasRunning = True

            ' A fresh instance with only defaults, so every value asserted below has to come from
            ' the saved file.
            Dim loaded As New ProgramSettings
            Assert.True(loaded.LoadProfile("Studio", False))
            With loaded
                ' The profile's Guid must match, so it is stored in the file and not made anew on
                ' load.
                Assert.Equal(saved.Guid, .Guid)
                Assert.Equal("127.0.0.1:2600", .MixerConnection)
                Assert.Equal("Radio", .LastDatabase)
                Assert.Equal(3, .LastStationId)
                Assert.True(.MultiStationEnabled)
                Assert.Equal(PlayoutSettingsCore.OpenOnStartupEnum.OnlyOpenThisStation, .Startup.AutoOpenStation)
                Assert.Equal(3, .Startup.InitialStationId)
                ' Assert.Single also fails if the station list comes back duplicated or empty.
                Assert.Equal(MultiStation.MediaEngineModeEnum.Dedicated, Assert.Single(.MultiStation.Stations).MediaEngineMode)
                Assert.True(.Connections.CmdProcessorTcpListenerEnabled)
                Assert.Equal(6950, .Connections.CmdProcessorTcpListenerPort)
                Assert.Equal(TimeSpan.FromSeconds(42), .Connections.ServerMessageTimeout)
                Assert.Equal(PlayoutSettingsCore.ButtonsSafetyModeEnum.AllSafetyOff, .Connections.XKeysButtonSafetyMode)
                Assert.True(.Keyboard.UseLegacyPlayerShortcuts)
                Assert.True(.Logging.LogGoPressesInDirectory)
                Assert.Equal("C:\Editors\editor.exe", .AudioEditor.EditorFilename)
                Assert.Equal(ProcessPriorityClass.AboveNormal, .AudioEditor.PriorityClass)
                Assert.True(.AudioEditor.UseTemporaryFilesPath)
                ' The test never sets IsEnabled, and it must load back False even though the
                ' editor's filename and other options are set.
                Assert.False(.AudioEditor.IsEnabled)
            End With
            Assert.True(PlayoutSettingsCore.LastQaeWasRunning)
        Finally
            ' The variable is restored before the delete, so the environment is put back even if
            ' deleting the folder throws.
            Environment.SetEnvironmentVariable("ProgramData", previous)
            Directory.Delete(programData, True)
        End Try
    End Sub

End Class

Imports GaldeLio.Smx5

''' <summary>
''' The media engine: a profile's settings, its players on this computer's audio devices and the
''' log of what they played.
''' </summary>
Public Class MediaEngine

    Public Enum PlayerTypeEnum
        ''' <summary>
        ''' Players on this computer's devices, served to other computers by the engine host.
        ''' </summary>
        EngineHost = 1
    End Enum

    Public Class NewPlayLogsAvailableEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' How many play logs are waiting.
        ''' </summary>
        Public ReadOnly Property Count As Integer

        Public Sub New(count As Integer)
            Me.Count = count
        End Sub
    End Class

    Public Event NewPlayLogsAvailableEvent(sender As MediaEngine, e As NewPlayLogsAvailableEventArgs)

    Public ReadOnly Property MediaPlayers As New MediaPlayerCollection

    Public ReadOnly Property MediaRecorders As New MediaRecorderCollection

    Public Property Settings As MediaEngineSettings

    Public ReadOnly Property ProfileName As String
        Get
            Return Settings?.ProfileName
        End Get
    End Property

    Private ReadOnly _PlayLogs As New List(Of PlayLogItem)

    ''' <summary>
    ''' Loads the profile's media engine settings (MediaEngineSettings{settingsSuffix}.xml).
    ''' </summary>
    Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsSuffix As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, profileName)
        Try
            Dim newSettings As New MediaEngineSettings
            newSettings.LoadProfile(profileName, settingsSuffix)
            Settings = newSettings
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"loading the media engine settings of profile '{profileName}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the audio library and creates Settings.NumberPlayers players, each on its output.
    ''' </summary>
    Public Function CreatePlayers(playerType As PlayerTypeEnum, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, playerType.ToString())
        Try
            Smx.InitialiseLibrary(___BRDebug.DebugMode)
            Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).ToList()
            Dim previewDevice = FindRenderDevice(devices, Settings.PreviewDeviceName)
            For reference = 1 To Settings.NumberPlayers
                Dim output = Settings.Players(reference - 1)
                Dim player As New MediaPlayerLocal(reference, FindRenderDevice(devices, output.DeviceName), previewDevice, CType(output.ChannelPair, SmxTypes.SmxChannelsEnum))
                AddHandler player.ItemPlayedEvent, AddressOf PlayerItemPlayed
                MediaPlayers.Players.Add(reference, player)
            Next
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"{MediaPlayers.NumberPlayers} players")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating the media engine's players", ex, silentMode)
            TerminatePlayers()
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The render device of that name; the default device for an empty name.
    ''' </summary>
    Private Shared Function FindRenderDevice(devices As List(Of SmxDeviceInfo), deviceName As String) As SmxDeviceInfo
        If String.IsNullOrEmpty(deviceName) Then Return SmxDeviceEnumerator.GetDefaultRenderDevice()
        Dim device = devices.FirstOrDefault(Function(d) d.Name = deviceName)
        If device Is Nothing Then Throw New ArgumentException($"The output device '{deviceName}' was not found.")
        Return device
    End Function

    ''' <summary>
    ''' Closes and removes the players and stops the audio library.
    ''' </summary>
    Public Sub TerminatePlayers()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        For Each player As MediaPlayerLocal In MediaPlayers.Players.Values
            RemoveHandler player.ItemPlayedEvent, AddressOf PlayerItemPlayed
            player.Dispose()
        Next
        MediaPlayers.Players.Clear()
        Smx.TerminateLibrary()
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' The play logs not yet collected; clearPlayLogCache marks them collected.
    ''' </summary>
    Public Function GetPlayLogs(clearPlayLogCache As Boolean) As List(Of PlayLogItem)
        SyncLock _PlayLogs
            Dim result = _PlayLogs.ToList()
            If clearPlayLogCache Then _PlayLogs.Clear()
            Return result
        End SyncLock
    End Function

    Private Sub PlayerItemPlayed(sender As MediaPlayerLocal, log As PlayLogItem)
        Dim count As Integer
        SyncLock _PlayLogs
            _PlayLogs.Add(log)
            count = _PlayLogs.Count
        End SyncLock
        RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs(count))
    End Sub

End Class

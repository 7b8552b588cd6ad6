Imports GaldeLio.Smx5

''' <summary>
''' The media engine: a profile's settings, its players and recorders, and the log of what the
''' players played. The players are on this computer's audio devices (Local, EngineHost) or are
''' those of a media engine host on another computer (Remote, at RemoteEngineAddress); the
''' recorders are always on this computer's capture device.
''' </summary>
Public Class MediaEngine

    Public Enum PlayerTypeEnum
        None = 0
        ''' <summary>
        ''' Players on this computer's devices, served to other computers by the engine host.
        ''' </summary>
        EngineHost = 1
        ''' <summary>
        ''' Players on this computer's devices, for this program.
        ''' </summary>
        Local = 2
        ''' <summary>
        ''' The players of the media engine host at RemoteEngineAddress.
        ''' </summary>
        Remote = 3
        ''' <summary>
        ''' The playout program's setting for Local.
        ''' </summary>
        ProPlayer = 4
        ''' <summary>
        ''' The playout program's setting for Remote.
        ''' </summary>
        RemoteEngineHost = 5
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

    ''' <summary>
    ''' Any player's ActionEvent.
    ''' </summary>
    Public Event ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

    ''' <summary>
    ''' Any recorder's ActionEvent.
    ''' </summary>
    Public Event RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)

    ''' <summary>
    ''' A remote engine has connected to its host.
    ''' </summary>
    Public Event EngineConnectedEvent(engine As MediaEngine, playerType As PlayerTypeEnum)

    ''' <summary>
    ''' The host of a remote engine has shut down.
    ''' </summary>
    Public Event EngineDisconnectedEvent(engine As MediaEngine, playerType As PlayerTypeEnum)

    ''' <summary>
    ''' The host of a remote engine can no longer be reached.
    ''' </summary>
    Public Event EngineFaultedEvent(engine As MediaEngine, playerType As PlayerTypeEnum)

    Public ReadOnly Property MediaPlayers As New MediaPlayers

    Public ReadOnly Property MediaRecorders As New MediaDevices

    Public Property Settings As MediaEngineSettings

    Public ReadOnly Property ProfileName As String
        Get
            Return Settings?.ProfileName
        End Get
    End Property

    ''' <summary>
    ''' The media engine host of a remote engine: "host:port".
    ''' </summary>
    Public Property RemoteEngineAddress As String = ""

    ''' <summary>
    ''' The program's id, given to the engine host as the connection's reference.
    ''' </summary>
    Public Property ApplicationGuid As Guid

    ''' <summary>
    ''' The station whose engine this is; -1 for the engine the stations share.
    ''' </summary>
    Public Property StationId As Integer = -1

    ''' <summary>
    ''' The players' type, as CreatePlayers made them.
    ''' </summary>
    Public ReadOnly Property PlayersType As PlayerTypeEnum

    ''' <summary>
    ''' The connection of a remote engine to its host; Nothing for other engines.
    ''' </summary>
    Public ReadOnly Property RemoteMediaEngineClient As RemoteMediaEngineClient

    Private ReadOnly _PlayLogs As New List(Of PlayLogItem)

    ' The audio library is started by the first engine that needs it and stopped after the last.
    Private Shared ReadOnly _SmxLock As New Object
    Private Shared _SmxUsers As Integer
    Private _UsesSmx As Boolean

    Private Sub UseSmx()
        SyncLock _SmxLock
            If _UsesSmx Then Return
            If _SmxUsers = 0 Then Smx.InitialiseLibrary(___BRDebug.DebugMode)
            _SmxUsers += 1
            _UsesSmx = True
        End SyncLock
    End Sub

    Private Sub ReleaseSmx()
        SyncLock _SmxLock
            If Not _UsesSmx Then Return
            _UsesSmx = False
            _SmxUsers -= 1
            If _SmxUsers = 0 Then Smx.TerminateLibrary()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the profile's media engine settings (MediaEngineSettings{settingsSuffix}.xml).
    ''' </summary>
    Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsSuffix As String, silentMode As Boolean) As Boolean
        Return LoadProfile(appType, profileName, settingsSuffix, MediaEngineSettings.DefaultNumberPlayers, Integer.MaxValue, silentMode)
    End Function

    ''' <summary>
    ''' Loads the profile's settings: defaultNumberPlayers players when the profile has no file,
    ''' and at most maxNumberPlayers.
    ''' </summary>
    Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsSuffix As String, defaultNumberPlayers As Integer, maxNumberPlayers As Integer, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, profileName)
        Try
            Dim newSettings As New MediaEngineSettings
            newSettings.LoadProfile(profileName, settingsSuffix, defaultNumberPlayers, maxNumberPlayers)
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
    ''' Creates the players: for Remote (RemoteEngineHost), connects to the engine host at
    ''' RemoteEngineAddress and takes its players; otherwise starts the audio library and creates
    ''' Settings.NumberPlayers players, each on its output. PlayersType is then Remote, Local (for
    ''' ProPlayer too) or EngineHost.
    ''' </summary>
    Public Function CreatePlayers(playerType As PlayerTypeEnum, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, playerType.ToString())
        If playerType = PlayerTypeEnum.RemoteEngineHost Then playerType = PlayerTypeEnum.Remote
        If playerType = PlayerTypeEnum.ProPlayer OrElse playerType = PlayerTypeEnum.None Then playerType = PlayerTypeEnum.Local
        Try
            If playerType = PlayerTypeEnum.Remote Then
                _RemoteMediaEngineClient = New RemoteMediaEngineClient(Me, RemoteEngineAddress)
                For Each player In _RemoteMediaEngineClient.Connect($"{Environment.MachineName} {ProfileName}", ApplicationGuid.ToString())
                    AddPlayer(player)
                Next
            Else
                UseSmx()
                Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).ToList()
                Dim previewDevice = FindRenderDevice(devices, Settings.PreviewDeviceName)
                For reference = 1 To Settings.NumberPlayers
                    Dim output = Settings.Players(reference - 1)
                    Dim player As New MediaPlayerLocal(reference, FindRenderDevice(devices, output.DeviceName), previewDevice, CType(output.ChannelPair, SmxTypes.SmxChannelsEnum))
                    AddHandler player.ItemPlayedEvent, AddressOf PlayerItemPlayed
                    AddPlayer(player)
                Next
            End If
            _PlayersType = playerType
            If playerType = PlayerTypeEnum.Remote Then RaiseEvent EngineConnectedEvent(Me, playerType)
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"{MediaPlayers.NumberPlayers} players")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"creating the media engine's players ({playerType})", ex, silentMode)
            TerminatePlayers()
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A player of the caller's own (an editor's), not one of MediaPlayers: on the preview output
    ''' (the default device when none is set), channels 1-2. The caller disposes of it.
    ''' </summary>
    Public Function CreatePreviewPlayer() As MediaPlayerLocal
        UseSmx()
        Dim device = FindRenderDevice(SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).ToList(), Settings?.PreviewDeviceName)
        Return New MediaPlayerLocal(0, device, device, SmxTypes.SmxChannelsEnum.Channels01x02)
    End Function

    Private Sub AddPlayer(player As MediaPlayerBase)
        AddHandler player.ActionEvent, AddressOf PlayerAction
        MediaPlayers.Players.Add(player.Reference, player)
    End Sub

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
    ''' Creates the recorder, on the capture device Settings.MediaDevices.RecordAudio names (the
    ''' default one for -1). A computer with no capture device gets no recorder.
    ''' </summary>
    Public Function CreateRecorders(silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            UseSmx()
            Dim devices = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture).ToList()
            Dim index As Integer = Settings.MediaDevices.RecordAudio
            Dim device = If(index >= 0 AndAlso index < devices.Count, devices(index), devices.FirstOrDefault(Function(d) d.IsDefault))
            If device IsNot Nothing Then
                Dim recorder As New MediaRecorderAudio(MediaRecorders.NumberDevices + 1, device.ID)
                AddHandler recorder.ActionEvent, AddressOf RecorderAction
                MediaRecorders.Devices.Add(recorder.Reference, recorder)
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"{MediaRecorders.NumberDevices} recorders")
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError("creating the media engine's recorders", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes and removes the players and recorders (a recording still running is abandoned),
    ''' disconnects from the engine host, and stops the audio library when no other engine uses it.
    ''' </summary>
    Public Sub TerminatePlayers()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        For Each player In MediaPlayers.Players.Values
            RemoveHandler player.ActionEvent, AddressOf PlayerAction
            If TypeOf player Is MediaPlayerLocal Then RemoveHandler DirectCast(player, MediaPlayerLocal).ItemPlayedEvent, AddressOf PlayerItemPlayed
            DirectCast(player, IDisposable).Dispose()
        Next
        MediaPlayers.Players.Clear()
        For Each recorder As MediaRecorderAudio In MediaRecorders.Devices.Values
            recorder.Dispose()
            RemoveHandler recorder.ActionEvent, AddressOf RecorderAction
        Next
        MediaRecorders.Devices.Clear()
        _RemoteMediaEngineClient?.Dispose()
        _RemoteMediaEngineClient = Nothing
        ReleaseSmx()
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

    ''' <summary>
    ''' Adds a play log of something played outside the engine's players.
    ''' </summary>
    Public Sub AddLocalPlayLog(log As PlayLogItem)
        AddPlayLogs({log})
    End Sub

    ''' <summary>
    ''' Adds play logs (those a remote engine's host sent) and tells NewPlayLogsAvailableEvent.
    ''' </summary>
    Friend Sub AddPlayLogs(logs As IEnumerable(Of PlayLogItem))
        Dim count As Integer
        SyncLock _PlayLogs
            _PlayLogs.AddRange(logs)
            count = _PlayLogs.Count
        End SyncLock
        If count > 0 Then RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs(count))
    End Sub

    Private Sub PlayerItemPlayed(sender As MediaPlayerLocal, log As PlayLogItem)
        log.StationId = StationId
        AddPlayLogs({log})
    End Sub

    Private Sub PlayerAction(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
        RaiseEvent ActionEvent(Me, sender, e)
    End Sub

    Private Sub RecorderAction(sender As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)
        RaiseEvent RecorderActionEvent(Me, sender, e)
    End Sub

    ''' <summary>
    ''' The host of a remote engine has shut down, or (faulted) can't be reached: the players are
    ''' NotReady.
    ''' </summary>
    Friend Sub RemoteEngineGone(faulted As Boolean)
        For Each player In MediaPlayers.Players.Values
            player.State.Status = MediaPlayerState.StatusEnum.NotReady
        Next
        If faulted Then
            RaiseEvent EngineFaultedEvent(Me, PlayersType)
        Else
            RaiseEvent EngineDisconnectedEvent(Me, PlayersType)
        End If
    End Sub

#Region "Metrics"

    Private Shared ReadOnly _Metrics As New Metrics

    ''' <summary>
    ''' Records the engine's state (players and their states, recorders) in the metrics.
    ''' </summary>
    Public Sub SendMetricsStatistics(properties As Dictionary(Of String, String))
        Dim values As New Dictionary(Of String, Double) From {
            {"players", MediaPlayers.NumberPlayers},
            {"playersRunning", MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Running)},
            {"recorders", MediaRecorders.NumberDevices},
            {"recordersIdle", MediaRecorders.GetAvailableDeviceCount(MediaDeviceBase.StatusBaseEnum.Idle)}}
        _Metrics.TrackEvent("MediaEngine.Statistics", WithProperty(properties, "playersType", PlayersType.ToString()), values)
    End Sub

    ''' <summary>
    ''' Records the engine's settings in the metrics, each player's output too when includePlayers.
    ''' </summary>
    Public Sub SendMetrics(includePlayers As Boolean, properties As Dictionary(Of String, String))
        If Settings Is Nothing Then Return
        Dim props = WithProperty(properties, "previewDevice", Settings.PreviewDeviceName)
        props("recordMediaLocally") = Settings.NewMedia.RecordMediaLocally.ToString()
        If includePlayers Then
            For i = 0 To Math.Min(Settings.NumberPlayers, Settings.Players.Count) - 1
                props($"player{i + 1}") = $"{Settings.Players(i).DeviceName}/{Settings.Players(i).ChannelPair}"
            Next
        End If
        _Metrics.TrackEvent("MediaEngine.Settings", props, New Dictionary(Of String, Double) From {{"numberPlayers", Settings.NumberPlayers}})
    End Sub

    Private Shared Function WithProperty(properties As Dictionary(Of String, String), name As String, value As String) As Dictionary(Of String, String)
        Dim result = If(properties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(properties))
        result(name) = value
        Return result
    End Function

#End Region

End Class

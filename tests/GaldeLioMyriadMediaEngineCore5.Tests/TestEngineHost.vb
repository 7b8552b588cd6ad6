Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The engine host's services (005's contracts) over an engine's first player, as far as the
''' tests need them, in one service on a free port of this computer: IMediaEngineServer at
''' net.tcp://localhost:port/MyriadMediaEngine5 and IMediaEngineServerPlayer at .../1. Plain
''' net.tcp, as Mono's WCF serves it; the two-way PreviewAction callback is not made (it hangs there).
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class TestEngineHost
    Implements IMediaEngineServer, IMediaEngineServerPlayer, IDisposable

    ''' <summary>
    ''' The engine whose settings and play logs the engine contract returns.
    ''' </summary>
    Private ReadOnly _Engine As MediaEngine
    ''' <summary>
    ''' The engine's first player, cast to MediaPlayerLocal. Every player operation below forwards
    ''' to it, so this host serves a single player.
    ''' </summary>
    Private ReadOnly _Player As MediaPlayerLocal
    Private ReadOnly _Host As ServiceHost
    ''' <summary>
    ''' Only the latest subscriber of each kind is kept. A new subscription replaces the old one,
    ''' and unsubscribing sets the field to Nothing, which the event handlers check with ?. before
    ''' calling back.
    ''' </summary>
    Private _EngineSubscriber As IMediaEngineServerCallback
    Private _PlayerSubscriber As IMediaEngineServerPlayerCallback

    ''' <summary>
    ''' Set once in the constructor from the port the system chose.
    ''' </summary>
    Public ReadOnly Property Port As Integer

    Public Sub New(engine As MediaEngine)
        _Engine = engine
        _Player = DirectCast(engine.MediaPlayers.Players(1), MediaPlayerLocal)
        ' Port 0 makes the system choose a free port. The listener is stopped at once so the
        ' service host can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim baseAddress As New Uri($"net.tcp://localhost:{Port}/MyriadMediaEngine5")
        ' Passing Me gives the host this one instance, as InstanceContextMode.Single requires, so
        ' all calls share the subscriber fields.
        _Host = New ServiceHost(Me, baseAddress)
        Dim binding As New NetTcpBinding(SecurityMode.None)
        ' An empty address puts the engine contract at the base address itself.
        _Host.AddServiceEndpoint(GetType(IMediaEngineServer), binding, "")
        ' Mono can't listen twice on a port: the player's address is served by the same listener.
        _Host.AddServiceEndpoint(GetType(IMediaEngineServerPlayer), binding, New Uri(baseAddress, "MyriadMediaEngine5/1"), baseAddress)
        _Host.Open()
        ' The handlers are attached after Open. Each forwards a player or engine event to the
        ' current subscriber and does nothing while there is none.
        AddHandler _Player.ActionEvent, Sub(s, e) _PlayerSubscriber?.Action(e)
        AddHandler _Player.MediaItemChangedEvent, Sub(s, item) _PlayerSubscriber?.MediaItemChanged(item)
        ' Only the count of new play logs goes to the callback.
        AddHandler engine.NewPlayLogsAvailableEvent, Sub(s, e) _EngineSubscriber?.PlayLogsAvailable(e.Count)
    End Sub

    ''' <summary>
    ''' Abort drops any open sessions at once instead of waiting for them to close.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Host.Abort()
    End Sub

#Region "IMediaEngineServer"

    ''' <summary>
    ''' Always answers Success.
    ''' </summary>
    Public Function PingEngine() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.Ping
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    ''' <summary>
    ''' The callback channel is taken from the context of the current call. The description and
    ''' reference arguments are not used.
    ''' </summary>
    Public Function SubscribeToEngineEvents(subscriberDescription As String, yourConnectionReference As String) As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.SubscribeToEngineEvents
        _EngineSubscriber = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerCallback)()
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    Public Function UnSubscribeFromEngineEvents() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.UnSubscribeFromEngineEvents
        _EngineSubscriber = Nothing
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    Public Function GetMediaEngineSettings() As MediaEngineSettings Implements IMediaEngineServer.GetMediaEngineSettings
        Return _Engine.Settings
    End Function

    ''' <summary>
    ''' Builds one summary from the single served player, so the list always has exactly one entry.
    ''' </summary>
    Public Function GetPlayersState() As List(Of MediaPlayerSummaryState) Implements IMediaEngineServer.GetPlayersState
        Dim state As New MediaPlayerSummaryState
        state.ReadFromPlayer(_Player)
        Return New List(Of MediaPlayerSummaryState) From {state}
    End Function

    ''' <summary>
    ''' Passes the flag straight to the engine, which decides whether its play log cache is cleared.
    ''' </summary>
    Public Function GetPlayLogs(clearPlayLogCache As Boolean) As List(Of PlayLogItem) Implements IMediaEngineServer.GetPlayLogs
        Return _Engine.GetPlayLogs(clearPlayLogCache)
    End Function

    Public Sub SetFallbackMediaList(mediaList As MediaList) Implements IMediaEngineServer.SetFallbackMediaList
    End Sub

    Public Function GetFallbackMediaList() As MediaList Implements IMediaEngineServer.GetFallbackMediaList
        Return Nothing
    End Function

    Public Function GetFallbackListRunningState() As Boolean Implements IMediaEngineServer.GetFallbackListRunningState
        Return False
    End Function

    Public Sub ClearFallbackMediaList() Implements IMediaEngineServer.ClearFallbackMediaList
    End Sub

    Public Sub StopAndClearFallbackList() Implements IMediaEngineServer.StopAndClearFallbackList
    End Sub

#End Region

#Region "IMediaEngineServerPlayer"

    ''' <summary>
    ''' Always answers Success, like the engine ping.
    ''' </summary>
    Public Function PingPlayer() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.Ping
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    ''' <summary>
    ''' Works like the engine subscription but stores the player callback. The options, description
    ''' and reference are not used.
    ''' </summary>
    Public Function SubscribeToPlayerEvents(subscriberDescription As String, yourConnectionReference As String, options As IMediaEngineServerPlayer.PlayerSubscriptionOptions) As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.SubscribeToPlayerEvents
        _PlayerSubscriber = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerPlayerCallback)()
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    Public Function UnSubscribeFromPlayerEvents() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.UnSubscribeFromPlayerEvents
        _PlayerSubscriber = Nothing
        Return IMediaEngineServer.ReturnCodeEnum.Success
    End Function

    ''' <summary>
    ''' Each player operation from here on forwards its arguments unchanged and returns the player's
    ''' own result.
    ''' </summary>
    Public Function ClosePlayer(actionSource As PlayerEventArgs.ActionSourceEnum) As Boolean Implements IMediaEngineServerPlayer.ClosePlayer
        Return _Player.Close(actionSource)
    End Function

    Public Function CueItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueItem
        Return _Player.CueItem(newMediaItem, params)
    End Function

    ''' <summary>
    ''' An optional enum parameter that is given as Nothing arrives as the enum's zero value and is
    ''' passed on as that value.
    ''' </summary>
    Public Function ReCue(Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.ReCue
        Return _Player.ReCue(actionSource)
    End Function

    Public Function CueList(mediaList As MediaList, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueList
        Return _Player.CueList(mediaList, params)
    End Function

    Public Sub ListClearItems() Implements IMediaEngineServerPlayer.ListClearItems
        _Player.ListClearItems()
    End Sub

    Public Function Pause(Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.Pause
        Return _Player.Pause(actionSource)
    End Function

    Public Function Play(Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.Play
        Return _Player.Play(actionSource)
    End Function

    Public Function PlayItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.PlayItem
        Return _Player.PlayItem(newMediaItem, params)
    End Function

    Public Function CueItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueItemSegment
        Return _Player.CueItemSegment(newMediaItem, segment, segmentType, params)
    End Function

    Public Function PlayItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.PlayItemSegment
        Return _Player.PlayItemSegment(newMediaItem, segment, segmentType, params)
    End Function

    Public Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekItem
        Return _Player.SeekItem(newMediaItem, newPosition, params)
    End Function

    Public Function SeekActualPercent(seekPercentage As Double, Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekActualPercent
        Return _Player.SeekActualPercent(seekPercentage, actionSource)
    End Function

    Public Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekActualPosition
        Return _Player.SeekActualPosition(newPosition, actionSource)
    End Function

    Public Function SeekPercent(seekPercentage As Double, Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekPercent
        Return _Player.SeekPercent(seekPercentage, actionSource)
    End Function

    Public Function SeekPosition(newPosition As TimeSpan, Optional actionSource As PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekPosition
        Return _Player.SeekPosition(newPosition, actionSource)
    End Function

    ''' <summary>
    ''' The volume setters assign the player's property and report True, since an assignment gives
    ''' no result to return.
    ''' </summary>
    Public Function SetCurrentVolume(newVolume As Single) As Boolean Implements IMediaEngineServerPlayer.SetCurrentVolume
        _Player.CurrentVolume = newVolume
        Return True
    End Function

    Public Function SetDefaultVolume(newVolume As Single) As Boolean Implements IMediaEngineServerPlayer.SetDefaultVolume
        _Player.DefaultVolume = newVolume
        Return True
    End Function

    ''' <summary>
    ''' The contract's Add maps onto the player's AddOrUpdateVolumeChange.
    ''' </summary>
    Public Function AddVolumeChange(change As SmoothStream5.VolumeChange) As Boolean Implements IMediaEngineServerPlayer.AddVolumeChange
        Return _Player.AddOrUpdateVolumeChange(change)
    End Function

    Public Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.RemoveVolumeChange
        Return _Player.RemoveVolumeChange(changeReference)
    End Function

    Public Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.Fade
        Return _Player.Fade(startTime, duration, notifyVolume, changeReference)
    End Function

    Public Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.FadeTo
        Return _Player.FadeTo(startTime, duration, toVolume, changeReference)
    End Function

    Public Function GetVolumeChangeReferences() As List(Of Integer) Implements IMediaEngineServerPlayer.GetVolumeChangeReferences
        Return _Player.GetVolumeChangeReferences()
    End Function

    Public Function GetVolumeChanges() As List(Of SmoothStream5.VolumeChange) Implements IMediaEngineServerPlayer.GetVolumeChanges
        Return _Player.GetVolumeChanges()
    End Function

    Public Function AddPositionNotification(position As SmoothStream5.AudioPlayer.PositionNotification) As Boolean Implements IMediaEngineServerPlayer.AddPositionNotification
        Return _Player.AddPositionNotification(position)
    End Function

    Public Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean Implements IMediaEngineServerPlayer.RemovePositionNotification
        Return _Player.RemovePositionNotification(notifyReference, userData)
    End Function

    ''' <summary>
    ''' Sets the property and reports True, in the same way as the volume setters.
    ''' </summary>
    Public Function SetPreviewMode(newPreviewMode As Boolean) As Boolean Implements IMediaEngineServerPlayer.SetPreviewMode
        _Player.PreviewMode = newPreviewMode
        Return True
    End Function

    Public Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean Implements IMediaEngineServerPlayer.CompleteActiveLoop
        Return _Player.CompleteActiveLoop(jumpToLoopEnd)
    End Function

    ''' <summary>
    ''' Reads the active loop from the player's state instead of calling a player method.
    ''' </summary>
    Public Function GetActiveLoop() As MediaLoopTiming Implements IMediaEngineServerPlayer.GetActiveLoop
        Return _Player.State.ActiveLoop
    End Function

#End Region

End Class

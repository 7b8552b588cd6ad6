Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' A player of a media engine host (005) on another computer, driven through its player service
''' (IMediaEngineServerPlayer at net.tcp://host:port/MyriadMediaEngine5/{reference}). Its state
''' follows the callbacks the host sends; while the host can't be reached the player is NotReady
''' and its actions return False.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class MediaPlayerRemote
    Inherits MediaPlayerBase
    Implements IMediaEngineServerPlayerCallback, IDisposable

    ''' <summary>
    ''' Both are created once in the constructor. The factory's InstanceContext wraps this object,
    ''' so the host's player callbacks arrive at the Callbacks methods, possibly on several threads
    ''' at once as CallbackBehavior allows.
    ''' </summary>
    Private ReadOnly _Factory As DuplexChannelFactory(Of IMediaEngineServerPlayer)
    Private ReadOnly _Channel As IMediaEngineServerPlayer

    ''' <summary>
    ''' Opens the player service at address and subscribes to the player's events.
    ''' </summary>
    Friend Sub New(reference As Integer, address As String, subscriberDescription As String, connectionReference As String)
        MyBase.New(reference)
        ' RemoteMediaEngineClient.Connect builds the address as its engine address plus
        ' /reference, and the binding is the same one the engine connection uses.
        _Factory = New DuplexChannelFactory(Of IMediaEngineServerPlayer)(New InstanceContext(Me), RemoteMediaEngineClient.NewBinding(), New EndpointAddress(address))
        _Channel = _Factory.CreateChannel()
        ' Subscribes at once with default options, so position updates come at most once a second.
        ' This call isn't wrapped by Remote, so a communication failure here throws out of the
        ' constructor.
        Dim result = _Channel.SubscribeToPlayerEvents(subscriberDescription, connectionReference, New IMediaEngineServerPlayer.PlayerSubscriptionOptions)
        ' A refusal such as AlreadySubscribed also throws, so the caller never gets a player whose
        ' subscription the host refused.
        If result <> IMediaEngineServer.ReturnCodeEnum.Success Then Throw New CommunicationException($"Player {reference} of the engine host refused the subscription: {result}")
    End Sub

    ''' <summary>
    ''' Takes the state the engine host reported for the player.
    ''' </summary>
    Friend Sub ReadSummaryState(summary As MediaPlayerSummaryState)
        ' Connect calls this right after construction and before the ping timer starts, so the
        ' player shows the host's status and times before any callback arrives.
        State.Status = summary.Status
        State.PlayedTimeActual = summary.PlayedTimeActual
        State.RemainingTimeActual = summary.RemainingTimeActual
        ' The host tells only the id of the item its player holds.
        State.MediaItem = If(summary.MediaId = 0, Nothing, New MediaItem(summary.MediaId))
    End Sub

    ''' <summary>
    ''' Pings the player service (keeping the subscription alive); False when it can't be reached.
    ''' </summary>
    Friend Function Ping() As Boolean
        ' Another return code gives False without changing the status; only a failed call also
        ' makes the player NotReady, through Remote. The engine client calls this before AndAlso,
        ' so every player is pinged even after one fails.
        Return Remote(Function() _Channel.Ping() = IMediaEngineServer.ReturnCodeEnum.Success, "pinging")
    End Function

    ''' <summary>
    ''' Runs a call of the player service; a failed call makes the player NotReady.
    ''' </summary>
    Private Function Remote(remoteCall As Func(Of Boolean), what As String) As Boolean
        ' Only CommunicationException, TimeoutException and ObjectDisposedException are caught;
        ' any other exception reaches the caller. A call that returns False leaves the status as
        ' it was.
        Try
            Return remoteCall()
        Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
            ' For example, Play on an unreachable host for player 3 reports "starting remote
            ' player 3", sets NotReady and returns False.
            RaisePlayerError($"{what} remote player {Reference}", ex)
            State.Status = MediaPlayerState.StatusEnum.NotReady
            Return False
        End Try
    End Function

#Region "Actions"

    ''' <summary>
    ''' Starts at 1, then holds only what the host last reported through CurrentVolumeChanged.
    ''' </summary>
    Private _CurrentVolume As Single = 1
    Public Overrides Property CurrentVolume As Single
        Get
            Return _CurrentVolume
        End Get
        Set(value As Single)
            ' The setter only asks the host. The getter changes when the CurrentVolumeChanged
            ' callback comes back, so a read right after a set can still give the old volume.
            Remote(Function() _Channel.SetCurrentVolume(value), "setting the volume of")
        End Set
    End Property

    Private _PreviewMode As Boolean
    Public Overrides Property PreviewMode As Boolean
        Get
            Return _PreviewMode
        End Get
        Set(value As Boolean)
            ' The stored mode changes only when the host accepts. A refusal or a failed call keeps
            ' the old mode, and no callback reports preview mode.
            If Remote(Function() _Channel.SetPreviewMode(value), "setting preview mode on") Then _PreviewMode = value
        End Set
    End Property

    ''' <summary>
    ''' Each action forwards to the same-named service call through Remote, with a verb that goes
    ''' into the error text. It returns the host's answer, or False on a failed call. On success
    ''' none of them changes State; State follows the Action callback.
    ''' </summary>
    Public Overrides Function Close(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.ClosePlayer(actionSource), "closing")
    End Function

    Public Overrides Function CueItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        Return Remote(Function() _Channel.CueItem(newMediaItem, params), "cueing on")
    End Function

    ''' <summary>
    ''' params is required here, although the service makes it optional.
    ''' </summary>
    Public Overrides Function CueList(mediaList As MediaList, params As ItemParams) As Boolean
        Return Remote(Function() _Channel.CueList(mediaList, params), "cueing a list on")
    End Function

    Public Overrides Function PlayItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        Return Remote(Function() _Channel.PlayItem(newMediaItem, params), "playing on")
    End Function

    Public Overrides Function ReCue(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.ReCue(actionSource), "re-cueing")
    End Function

    Public Overrides Function Play(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.Play(actionSource), "starting")
    End Function

    Public Overrides Function Pause(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.Pause(actionSource), "pausing")
    End Function

    ''' <summary>
    ''' Both seeks go to the service's Actual forms and give the same error text.
    ''' </summary>
    Public Overrides Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.SeekActualPosition(newPosition, actionSource), "seeking")
    End Function

    Public Overrides Function SeekActualPercent(seekPercentage As Double, Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return Remote(Function() _Channel.SeekActualPercent(seekPercentage, actionSource), "seeking")
    End Function

    Public Overrides Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Return Remote(Function() _Channel.Fade(startTime, duration, notifyVolume, changeReference), "fading")
    End Function

    Public Overrides Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Return Remote(Function() _Channel.FadeTo(startTime, duration, toVolume, changeReference), "fading")
    End Function

    Public Overrides Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean
        Return Remote(Function() _Channel.CompleteActiveLoop(jumpToLoopEnd), "leaving the loop of")
    End Function

#End Region

#Region "Callbacks"

    Public Sub ItemCued(item As MediaPlayerLocal.ItemCuedEventClass) Implements IMediaEngineServerPlayerCallback.ItemCued
    End Sub

    ''' <summary>
    ''' The host sends the full item here, unlike ReadSummaryState, which builds an item from its id
    ''' alone.
    ''' </summary>
    Public Sub MediaItemChanged(newMediaItem As MediaItem) Implements IMediaEngineServerPlayerCallback.MediaItemChanged
        State.MediaItem = newMediaItem
        RaiseMediaItemChanged(newMediaItem)
    End Sub

    ''' <summary>
    ''' The host asks before an action: True when a handler here has taken it over.
    ''' </summary>
    Public Function PreviewActionCallback(e As PlayerEventArgs) As Boolean Implements IMediaEngineServerPlayerCallback.PreviewAction
        ' The base's PreviewAction answer is inverted before it goes back, so the host gets True
        ' exactly when PreviewAction returned False.
        Return Not PreviewAction(e.Action, e.ActionSource)
    End Function

    ''' <summary>
    ''' What the host's player did: its state follows, and ActionEvent is raised here.
    ''' </summary>
    Public Sub Action(e As PlayerEventArgs) Implements IMediaEngineServerPlayerCallback.Action
        ' Only these four actions change the status; any other action leaves it, though the lines
        ' below still take the item and position from it. For example, Closed gives Idle, no item
        ' and a played time of zero.
        Select Case e.Action
            Case PlayerEventArgs.ActionEnum.Cued : State.Status = MediaPlayerState.StatusEnum.Cued
            Case PlayerEventArgs.ActionEnum.Started : State.Status = MediaPlayerState.StatusEnum.Playing
            Case PlayerEventArgs.ActionEnum.Paused : State.Status = MediaPlayerState.StatusEnum.Paused
            Case PlayerEventArgs.ActionEnum.Closed : State.Status = MediaPlayerState.StatusEnum.Idle
        End Select
        State.MediaItem = If(e.Action = PlayerEventArgs.ActionEnum.Closed, Nothing, e.MediaItem)
        ' RemainingTimeActual isn't touched here; PositionLevelsChanged and ReadSummaryState set
        ' it.
        State.PlayedTimeActual = If(e.Action = PlayerEventArgs.ActionEnum.Closed, TimeSpan.Zero, e.Position)
        ' Raised after State is updated, so handlers see the new status, item and position.
        RaiseAction(e)
    End Sub

    Public Sub CurrentVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.CurrentVolumeChanged
        ' Stored before the event is raised, so handlers that read CurrentVolume see the new
        ' value.
        _CurrentVolume = newVolume
        RaiseCurrentVolumeChanged(newVolume)
    End Sub

    Public Sub DefaultVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.DefaultVolumeChanged
        ' No default volume is stored here; the event only passes the value on.
        RaiseDefaultVolumeChanged(newVolume)
    End Sub

    Public Sub PositionLevelsChanged(e As PositionLevelChangedEventArgs) Implements IMediaEngineServerPlayerCallback.PositionLevelsChanged
        ' Levels isn't kept: only the times and the percentage go into State before the position
        ' event.
        State.PlayedTimeActual = e.PlayedTime
        State.RemainingTimeActual = e.RemainingTime
        State.OverallPercentPlayedActual = e.OverallPercentPlayed
        RaisePositionChanged()
    End Sub

#End Region

    ''' <summary>
    ''' Unsubscribes and drops the connection (aborted: Mono's WCF doesn't close a duplex channel
    ''' in time).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' This fails when the host is gone; the catch takes any exception so the aborts below
            ' always run.
            _Channel.UnSubscribeFromPlayerEvents()
        Catch ex As Exception
            ' The host has gone already: there is nothing to unsubscribe from.
        End Try
        ' Aborting the channel and then the factory drops the connection at once, without waiting
        ' for the host.
        DirectCast(_Channel, ICommunicationObject).Abort()
        _Factory.Abort()
    End Sub

End Class

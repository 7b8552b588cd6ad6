Namespace RemoteMediaEngine

    ''' <summary>
    ''' One player of the media engine host, at MyriadMediaEngine5/{player reference}. A subscriber
    ''' gets the player's events through IMediaEngineServerPlayerCallback.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IMediaEngineServerPlayerCallback), SessionMode:=SessionMode.Required)>
    Public Interface IMediaEngineServerPlayer

        ''' <summary>
        ''' How a subscriber wants the player's events.
        ''' </summary>
        <DataContract>
        Class PlayerSubscriptionOptions
            ''' <summary>
            ''' The shortest time between two position updates sent to the subscriber.
            ''' </summary>
            <DataMember> Public Property PositionUpdateInterval As TimeSpan = TimeSpan.FromSeconds(1)
        End Class

        ''' <summary>
        ''' Only Success counts as alive in MediaPlayerRemote. RemoteMediaEngineClient's timer calls
        ''' it every 10 seconds for each remote player, so the host keeps the subscription.
        ''' </summary>
        <OperationContract>
        Function Ping() As IMediaEngineServer.ReturnCodeEnum

        ''' <summary>
        ''' Registers the calling session's callback channel for this player's events.
        ''' yourConnectionReference names the client's connection, and options sets how often
        ''' position updates come. MediaPlayerRemote throws a CommunicationException on any answer
        ''' but Success.
        ''' </summary>
        <OperationContract>
        Function SubscribeToPlayerEvents(subscriberDescription As String, yourConnectionReference As String, options As PlayerSubscriptionOptions) As IMediaEngineServer.ReturnCodeEnum

        ''' <summary>
        ''' MediaPlayerRemote calls this while disposing and ignores any failure, since the host may
        ''' be gone already.
        ''' </summary>
        <OperationContract>
        Function UnSubscribeFromPlayerEvents() As IMediaEngineServer.ReturnCodeEnum

        ''' <summary>
        ''' actionSource tells the host who asked; MediaPlayerRemote hands the Boolean answer to its
        ''' own caller unchanged.
        ''' </summary>
        <OperationContract>
        Function ClosePlayer(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean

        ''' <summary>
        ''' params is optional and is Nothing when left out; the item crosses to the host serialized
        ''' as a data contract.
        ''' </summary>
        <OperationContract>
        Function CueItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        ''' <summary>
        ''' The optional action sources on these calls default to Nothing, which for an enum is its
        ''' zero value; MediaPlayerRemote always passes one explicitly.
        ''' </summary>
        <OperationContract>
        Function ReCue(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        ''' <summary>
        ''' MediaPlayerRemote requires params for a list, although the contract makes it optional
        ''' here.
        ''' </summary>
        <OperationContract>
        Function CueList(mediaList As MediaList, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        <OperationContract>
        Sub ListClearItems()

        <OperationContract>
        Function Pause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        <OperationContract>
        Function Play(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        <OperationContract>
        Function PlayItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        ''' <summary>
        ''' These two cue or play just one segment of the item, given as a MediaTiming with its
        ''' segment type.
        ''' </summary>
        <OperationContract>
        Function CueItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        <OperationContract>
        Function PlayItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        ''' <summary>
        ''' Takes the item together with the position to seek to, so the host gets both in one call.
        ''' </summary>
        <OperationContract>
        Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean

        ''' <summary>
        ''' There are four ways to seek: by percentage or by time, each in an Actual and a plain
        ''' form. MediaPlayerRemote forwards only the two Actual ones.
        ''' </summary>
        <OperationContract>
        Function SeekActualPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        <OperationContract>
        Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        <OperationContract>
        Function SeekPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        <OperationContract>
        Function SeekPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean

        ''' <summary>
        ''' MediaPlayerRemote doesn't store the volume it sets here; it takes the value from the
        ''' CurrentVolumeChanged callback instead.
        ''' </summary>
        <OperationContract>
        Function SetCurrentVolume(newVolume As Single) As Boolean

        <OperationContract>
        Function SetDefaultVolume(newVolume As Single) As Boolean

        <OperationContract>
        Function AddVolumeChange(change As SmoothStream5.VolumeChange) As Boolean

        ''' <summary>
        ''' A change is removed by a VolumeChangeReasonEnum value, the same type Fade and FadeTo
        ''' take as changeReference.
        ''' </summary>
        <OperationContract>
        Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean

        <OperationContract>
        Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean

        <OperationContract>
        Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean

        ''' <summary>
        ''' Returns the references as Integers, while RemoveVolumeChange takes the reason enum.
        ''' </summary>
        <OperationContract>
        Function GetVolumeChangeReferences() As List(Of Integer)

        <OperationContract>
        Function GetVolumeChanges() As List(Of SmoothStream5.VolumeChange)

        ''' <summary>
        ''' A position notification is added as a whole object but removed by its notifyReference
        ''' and userData pair.
        ''' </summary>
        <OperationContract>
        Function AddPositionNotification(position As SmoothStream5.AudioPlayer.PositionNotification) As Boolean

        <OperationContract>
        Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean

        ''' <summary>
        ''' MediaPlayerRemote keeps its PreviewMode only after this returns True.
        ''' </summary>
        <OperationContract>
        Function SetPreviewMode(newPreviewMode As Boolean) As Boolean

        ''' <summary>
        ''' MediaPlayerRemote forwards jumpToLoopEnd unchanged.
        ''' </summary>
        <OperationContract>
        Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean

        <OperationContract>
        Function GetActiveLoop() As MediaLoopTiming

    End Interface

    ''' <summary>
    ''' What a player of the engine host tells its subscribers. PreviewAction is answered: True
    ''' when the subscriber has handled the action itself.
    ''' </summary>
    Public Interface IMediaEngineServerPlayerCallback

        ''' <summary>
        ''' This is one-way, like every callback here except PreviewAction: the host sends it and
        ''' doesn't wait for the subscriber.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub ItemCued(item As MediaPlayerLocal.ItemCuedEventClass)

        <OperationContract(IsOneWay:=True)>
        Sub MediaItemChanged(newMediaItem As MediaItem)

        ''' <summary>
        ''' This is the one two-way callback, so the host waits for the subscriber's Boolean before
        ''' it goes on with the action.
        ''' </summary>
        <OperationContract>
        Function PreviewAction(e As MediaPlayerState.PlayerEventArgs) As Boolean

        ''' <summary>
        ''' MediaPlayerRemote sets its status from the Cued, Started, Paused and Closed actions and
        ''' takes the item and position from every action.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub Action(e As MediaPlayerState.PlayerEventArgs)

        <OperationContract(IsOneWay:=True)>
        Sub CurrentVolumeChanged(newVolume As Single)

        <OperationContract(IsOneWay:=True)>
        Sub DefaultVolumeChanged(newVolume As Single)

        ''' <summary>
        ''' Sent no more often than the subscription's PositionUpdateInterval, which is one second
        ''' by default. MediaPlayerRemote copies the times and the percentage, but not Levels.
        ''' </summary>
        <OperationContract(IsOneWay:=True)>
        Sub PositionLevelsChanged(e As PositionLevelChangedEventArgs)

    End Interface

End Namespace

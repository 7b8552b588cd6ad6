Namespace RemoteMediaEngine

    ''' <summary>
    ''' The media engine host's service: its settings, its players' state, play logs and the
    ''' fallback list. A subscriber gets the IMediaEngineServerCallback calls and must Ping within
    ''' the host's subscriber time-out.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IMediaEngineServerCallback), SessionMode:=SessionMode.Required)>
    Public Interface IMediaEngineServer

        ''' <summary>
        ''' The engine and player services answer with these. The second name of a value is the
        ''' one the player service uses for the same case.
        ''' </summary>
        Enum ReturnCodeEnum
            Success = 0
            PingError = 1
            ServerShuttingDown = 2
            EngineShuttingDown = ServerShuttingDown
            AlreadySubscribed = 3
            DispatcherError = 4
            FailedToBestowSubscription = DispatcherError
            GeneralError = 5
            UnknownError = GeneralError
            NotSubscribed = 6
            NoSuchSubscriber = NotSubscribed
        End Enum

        <OperationContract>
        Function Ping() As ReturnCodeEnum

        <OperationContract>
        Function SubscribeToEngineEvents(subscriberDescription As String, yourConnectionReference As String) As ReturnCodeEnum

        <OperationContract>
        Function UnSubscribeFromEngineEvents() As ReturnCodeEnum

        <OperationContract>
        Function GetMediaEngineSettings() As MediaEngineSettings

        <OperationContract>
        Function GetPlayersState() As List(Of MediaPlayerSummaryState)

        <OperationContract>
        Function GetPlayLogs(clearPlayLogCache As Boolean) As List(Of PlayLogItem)

        <OperationContract>
        Sub SetFallbackMediaList(mediaList As MediaList)

        <OperationContract>
        Function GetFallbackMediaList() As MediaList

        <OperationContract>
        Function GetFallbackListRunningState() As Boolean

        <OperationContract>
        Sub ClearFallbackMediaList()

        <OperationContract>
        Sub StopAndClearFallbackList()

    End Interface

    ''' <summary>
    ''' What the engine host tells its subscribers.
    ''' </summary>
    Public Interface IMediaEngineServerCallback

        <OperationContract(IsOneWay:=True)>
        Sub PlayLogsAvailable(count As Integer)

        <OperationContract(IsOneWay:=True)>
        Sub FallbackMediaListRunningChanged(isRunning As Boolean)

        <OperationContract(IsOneWay:=True)>
        Sub ServerTerminating()

    End Interface

End Namespace

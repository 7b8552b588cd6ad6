Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' The playout service over net.tcp. A client subscribes, and asks for the QAE events if it
    ''' wants them, to be called back through IPlayoutSvcCallback; it must Ping within the
    ''' subscriber time-out of the playout's connection settings.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IPlayoutSvcCallback), SessionMode:=SessionMode.Required)>
    Public Interface IPlayoutDuplexSvc
        Inherits IPlayoutSvcBase, IPlayoutSvcNovel

        Enum ReturnCodeEnum
            Success = 0
            Failure = 1
            ServiceShuttingDown = 2
            AlreadySubscribed = 3
            NotSubscribed = 4
            SubscriberNotFound = 5
            NotADuplexCallSvc = 6
            InvokeFailure = 7
            RemoveFailure = 8
            Fault = 9
        End Enum

        <OperationContract>
        Function Ping() As ReturnCodeEnum

        <OperationContract>
        Function SubscribeToServiceEvents(subscriberDescription As String, yourConnectionReference As String) As ReturnCodeEnum

        <OperationContract>
        Function UnSubscribeFromServiceEvents() As ReturnCodeEnum

        <OperationContract>
        Function RequestStartQaeEvents() As ReturnCodeEnum

        <OperationContract>
        Function RequestStopQaeEvents() As ReturnCodeEnum

        <OperationContract>
        Function SettingsGetDatabaseSettings() As DatabaseSettings

        <OperationContract>
        Function SettingsGetStationSettings() As StationSettings

        <OperationContract>
        Function ApplicationGetVersion() As IPlayoutSvcBase.ApplicationVersion

        <OperationContract>
        Function MediaReadItem(mediaId As Integer) As MediaItem

        ''' <summary>
        ''' The media item's image of that type, as the bytes of its file.
        ''' </summary>
        <OperationContract>
        Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As Byte()

        <OperationContract>
        Function FavouritesGetCurrentSet() As FavouritesSet

        <OperationContract>
        Function FavouritesGetSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As FavouritesSet

        <OperationContract>
        Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As FavouritesSetList

        ''' <summary>
        ''' Plays the favourite of the current set (by its index, else by its media id); gives the
        ''' player's reference.
        ''' </summary>
        <OperationContract>
        Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer

        ''' <summary>
        ''' Cues the media item in the player; gives the player's index.
        ''' </summary>
        <OperationContract>
        Function PlayersCueMedia(player As Integer, mediaId As Integer) As Integer

        <OperationContract>
        Function PlayersGetPlayerState(player As Integer) As MediaPlayerSummaryState

        <OperationContract>
        Function PlayersGetPlayersState() As List(Of MediaPlayerSummaryState)

        <OperationContract>
        Function HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As HardwareLineStateEnum

        <OperationContract>
        Function QaeGo() As Boolean

        <OperationContract>
        Sub QaeToggleItemChainType(itemIndex As Integer)

        <OperationContract>
        Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Boolean

        <OperationContract>
        Function QaeGetMode() As DbCoreShared.QaeModeEnum

        <OperationContract>
        Function OnAirControlGetStatus() As OnAirControl.StatusEnum

    End Interface

End Namespace

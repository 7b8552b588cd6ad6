Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' The playout service over HTTP, answering in JSON (or XML when asked). A failed call
    ''' answers 409 Conflict with an ErrorData.
    ''' </summary>
    <ServiceContract>
    Public Interface IPlayoutSimpleSvc
        Inherits IPlayoutSvcBase, IPlayoutSvcNovel

        <OperationContract>
        <WebGet>
        Function SettingsGetProfileName() As String

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersPlay(player As Integer) As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersPlayPause(player As Integer) As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersReCue(player As Integer) As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersPause(player As Integer) As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersClose(player As Integer) As Boolean

        ''' <summary>
        ''' Plays the media item in the player; gives the player's index.
        ''' </summary>
        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersPlayMedia(player As Integer, mediaId As Integer) As Integer

        ''' <summary>
        ''' Cues the favourite of the current set (by its index, else by its media id); gives the
        ''' player's reference, or 0.
        ''' </summary>
        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer

        ''' <summary>
        ''' Cues the media item in the player; gives the player's index.
        ''' </summary>
        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function PlayersCueMedia(player As Integer, mediaId As Integer) As Integer

        <OperationContract>
        <WebGet>
        Function PlayersGetPlayerState(player As Integer) As MediaPlayerSummaryState

        <OperationContract>
        <WebGet>
        Function PlayersGetPlayersState() As List(Of MediaPlayerSummaryState)

        ''' <summary>
        ''' The line's state by name.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As String

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function QaeGo() As Boolean

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Sub QaeToggleItemChainType(itemIndex As Integer)

        <OperationContract>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
        Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Boolean

        ''' <summary>
        ''' The QAE's first active item, or Nothing.
        ''' </summary>
        <OperationContract>
        <WebGet>
        <ServiceKnownType(GetType(QaeMediaItem))>
        Function QaeGetCurrentItem() As QaeBaseItem

        ''' <summary>
        ''' The items the QAE is playing or is about to play.
        ''' </summary>
        <OperationContract>
        <WebGet>
        <ServiceKnownType(GetType(QaeMediaItem))>
        Function QaeGetCurrentItems() As QaeItems

        ''' <summary>
        ''' The QAE's mode by name.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function QaeGetMode() As String

        ''' <summary>
        ''' The on-air control status by name.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function OnAirControlGetStatus() As String

        <OperationContract>
        <WebGet>
        Function StationGetInformation() As StationInfo

        <OperationContract>
        <WebGet>
        Function DatabaseGetInformation() As DatabaseDescription

        ''' <summary>
        ''' The media item's image of that type: its file, with the image's content type.
        ''' </summary>
        <OperationContract>
        <WebGet>
        Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As IO.Stream

        <OperationContract>
        <WebGet>
        Function CurrentUserGetInfo() As MyriadUser

        ''' <summary>
        ''' The playout's user; setting it tells the net.tcp subscribers (CurrentUserChanged). Not
        ''' an operation of the service.
        ''' </summary>
        Property CurrentUser As MyriadUser

    End Interface

End Namespace

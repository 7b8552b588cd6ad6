Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' Helpers shared by the whole GaldeLio.MyriadPlayoutCore5 library and its callers.
''' </summary>
Partial Public NotInheritable Class PlayoutCoreShared

    ''' <summary>
    ''' Who executed a view's command, when it asks (a log view's JumpToNow, for instance).
    ''' </summary>
    Public Enum DelegateCommandCallerTypeEnum
        User = 0
        ExternalCommand
        LayoutTile
        Hardware
    End Enum

#Region "quick play"

    ''' <summary>
    ''' Plays the item on a player of the owner's engine: the player playerIndex when above 0,
    ''' else its first free player (destinationPlayer leaves the choice to the engine). In
    ''' SinglePlay mode a player already holding the item plays it rather than a second one.
    ''' Returns the player; Nothing when no player could take or play it. myriadDatabase and
    ''' refreshDisplay are the callers' and change nothing here.
    ''' </summary>
    Public Shared Function QuickPlayMediaItem(mediaItem As MediaItem,
                                              Optional forcePlay As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Default,
                                              Optional playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum = MediaEngCoreShared.PlayMediaSourceEnum.Unknown,
                                              Optional destinationPlayer As PlayerOrderSettings.ItemTypesEnum = PlayerOrderSettings.ItemTypesEnum.NotSet,
                                              Optional owner As MediaEngine = Nothing,
                                              Optional myriadDatabase As MyriadDatabase = Nothing,
                                              Optional playerIndex As Integer = 0,
                                              Optional refreshDisplay As Boolean = False) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {mediaItem?.MediaId} {forcePlay} player {playerIndex}")
        Dim player As MediaPlayerBase = GetQuickPlayer(mediaItem, forcePlay, owner, playerIndex)
        Dim params As New MediaPlayerBase.ItemParams With {.ActionSource = ActionSourceOf(playMediaSource)}
        Dim played As Boolean
        If player Is Nothing Then
            played = False
        ElseIf IsHolding(player, mediaItem) AndAlso forcePlay = QuickPlayMediaModeEnum.SinglePlay Then
            played = player.State.IsPlaying OrElse player.Play(params.ActionSource)
        Else
            played = player.PlayItem(mediaItem, params)
        End If
        ExitMethod2(DebugMode.Normal, If(played, $"player {player.Reference}", "not played"))
        Return If(played, player, Nothing)
    End Function

    ''' <summary>
    ''' QuickPlayMediaItem, but the item is only cued; in SinglePlay mode a player already
    ''' holding it is returned as it is.
    ''' </summary>
    Public Shared Function QuickCueMediaItem(mediaItem As MediaItem,
                                             Optional forcePlay As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Default,
                                             Optional playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum = MediaEngCoreShared.PlayMediaSourceEnum.Unknown,
                                             Optional destinationPlayer As PlayerOrderSettings.ItemTypesEnum = PlayerOrderSettings.ItemTypesEnum.NotSet,
                                             Optional owner As MediaEngine = Nothing,
                                             Optional myriadDatabase As MyriadDatabase = Nothing,
                                             Optional playerIndex As Integer = 0,
                                             Optional refreshDisplay As Boolean = False) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {mediaItem?.MediaId} {forcePlay} player {playerIndex}")
        Dim player As MediaPlayerBase = GetQuickPlayer(mediaItem, forcePlay, owner, playerIndex)
        Dim cued As Boolean
        If player Is Nothing Then
            cued = False
        ElseIf IsHolding(player, mediaItem) AndAlso forcePlay = QuickPlayMediaModeEnum.SinglePlay Then
            cued = True
        Else
            cued = player.CueItem(mediaItem, New MediaPlayerBase.ItemParams With {.ActionSource = ActionSourceOf(playMediaSource)})
        End If
        ExitMethod2(DebugMode.Normal, If(cued, $"player {player.Reference}", "not cued"))
        Return If(cued, player, Nothing)
    End Function

    Private Shared Function GetQuickPlayer(mediaItem As MediaItem, forcePlay As QuickPlayMediaModeEnum, owner As MediaEngine, playerIndex As Integer) As MediaPlayerBase
        If mediaItem Is Nothing OrElse owner Is Nothing Then Return Nothing
        Dim player As MediaPlayerBase = Nothing
        If playerIndex > 0 Then
            owner.MediaPlayers.Players.TryGetValue(playerIndex, player)
            Return player
        End If
        If forcePlay = QuickPlayMediaModeEnum.SinglePlay Then player = owner.MediaPlayers.GetPlayerByMediaId(mediaItem.MediaId)
        Return If(player, owner.MediaPlayers.GetAvailablePlayer(mediaItem.ContentType))
    End Function

    Private Shared Function IsHolding(player As MediaPlayerBase, mediaItem As MediaItem) As Boolean
        Return player.State.MediaItem IsNot Nothing AndAlso player.State.MediaItem.MediaId = mediaItem.MediaId
    End Function

    ''' <summary>
    ''' The service, a remote control and the web all ask through the media service.
    ''' </summary>
    Private Shared Function ActionSourceOf(playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum) As PlayerEventArgs.ActionSourceEnum
        If playMediaSource = MediaEngCoreShared.PlayMediaSourceEnum.Unknown Then Return PlayerEventArgs.ActionSourceEnum.Unknown
        Return PlayerEventArgs.ActionSourceEnum.MediaService
    End Function

#End Region

End Class

' Interprets text commands for the players of a playout media engine. The verb picks an action.
' Parameter 0 picks a station, whose engine is used, or the application-wide engine. Later
' parameters give a player slot, a media item, a fade duration or a volume. HandlePlayersCommand
' works in three stages inside a With block on that engine: query verbs return at once; a
' validation Select checks parameter counts and resolves playerIndex, mediaId and mediaItem; a
' final Select acts on the player at that index. Each exit logs through WBDebug.ExitMethod and
' returns a PerformResult with a result code, a message and, for queries, a payload. The waiting
' verbs block the calling thread, polling every 50 ms until the player moves on.
Imports Newtonsoft.Json
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Parameters are positional: index 0 is the station, index 1 the player index, and Item verbs
    ''' add a mediaId at index 2. Fade durations in milliseconds and volume percentages follow after
    ''' those.
    ''' </summary>
    Friend Function HandlePlayersCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As PerformResult
        '>>>EnterMethod>>>
        WBDebug.EnterMethod()
        '<<<EnterMethod<<<

        '<<<MethodAutoPrefix<<<

        If String.IsNullOrWhiteSpace(objectVerb) Then
            '>>>*LogWrite>>>
            WBDebug.ExitMethod("failed, no Verb")
            '<<<*LogWrite<<<
            Return New PerformResult(PerformResult.ResultEnum.InvalidCommand, "No Verb")
        End If

        'parse the command
        Dim commandVerb As PlayersCommandTypeEnum = PlayersCommandTypeEnum.Unknown
        ' Matching ignores case, so "play" and "PLAY" pick the same verb. If the text matches no
        ' member, TryParse overwrites commandVerb with the enum's zero value rather than keeping
        ' the initial value. The returned Boolean is ignored, so that value is carried forward.
        ' Numeric text also parses, as the enum value with that number.
        System.Enum.TryParse(objectVerb, True, commandVerb)

        ' Swapping Nothing for an empty array lets every later Count test and index read run
        ' without a null check. With no parameters, the query verbs still work and the rest fail
        ' the parameter-count checks.
        If parametersArray Is Nothing Then parametersArray = New String() {}

        ' Element 0 is the station identifier, and an empty string is passed when there are no
        ' parameters. A negative result selects the application-wide engine, and that same value
        ' is stamped into each GetStatus entry.
        Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)))

        ' Every verb below works on this engine only, so players counted, played or closed belong
        ' to the station chosen here.
        Dim mediaEngine As MediaEngine
        If stationId < 0 Then
            mediaEngine = My.Application.MediaEngine
        Else
            Dim activeStationInfo As GaldeLio.MyriadPlayout5.ActiveStationInfo = Nothing
            ' Only stations present in ActiveStations can be addressed; an unknown id returns
            ' InvalidStationId before any verb-specific checks run.
            If Not My.Application.ActiveStations.TryGetValue(stationId, activeStationInfo) Then
                '>>>*LogWrite>>>
                WBDebug.ExitMethod("failed, station not open")
                '<<<*LogWrite<<<
                Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "station Not Open")
            End If

            ' The null-conditional test covers both a dictionary entry holding Nothing and a
            ' station whose MediaEngine is not set, so the assignment below never reads a member
            ' of Nothing.
            If activeStationInfo?.MediaEngine Is Nothing Then
                '>>>*LogWrite>>>
                WBDebug.ExitMethod("failed, station does not have a Media Engine")
                '<<<*LogWrite<<<
                Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "station does not have a Media Engine")
            End If

            mediaEngine = activeStationInfo.MediaEngine
        End If

        ' Inside this block each leading dot, such as .MediaPlayers, refers to the engine just
        ' chosen, until the nested With in CloseAll rebinds the dots to its MediaPlayers.
        With mediaEngine
            ' Query verbs that need no player index are answered first and return immediately. Any
            ' other verb drops out of this Select to the parameter checks, so these three work
            ' even with an empty parameter array.
            Select Case commandVerb
                ' The count travels as the result's payload, with an empty message.
                Case PlayersCommandTypeEnum.GetCount
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaPlayers.NumberPlayers)

                ' Counts only players whose status is Idle, as GetAvailablePlayerCount decides.
                Case PlayersCommandTypeEnum.GetEmptyCount
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Idle))

                ' Builds one PlayerStatusResult per player in Players.Values order. The query is
                ' deferred, so player states are read while SerializeObject enumerates it, and the
                ' payload is that JSON array text. An engine with no players gives "[]".
                Case PlayersCommandTypeEnum.GetStatus
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Dim playerStatuses = From p As MediaPlayerBase In .MediaPlayers.Players.Values Select New PlayerStatusResult(stationId, p)
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", JsonConvert.SerializeObject(playerStatuses))

            End Select


            '>>>***Handle Commands that require a Media Player Index***
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                '>>>*LogWrite>>>
                WBDebug.ExitMethod("failed, no parameters")
                '<<<*LogWrite<<<
                Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "No parameters")
            End If

            'Get Player Number, mediaId and check for errors
            Dim playerIndex As Integer = 0
            ' mediaId and mediaItem stay 0 and Nothing for verbs addressed by player index. Only
            ' the Item branch fills them, and the Item verbs quote mediaId in their failure
            ' messages.
            Dim mediaId As Integer = 0
            Dim mediaItem As MediaItem = Nothing
            ' This Select validates the input and resolves playerIndex, plus mediaId and mediaItem
            ' for Item verbs. Branches that finish the work themselves return from here. The rest
            ' leave the Select, and the final Select acts on Players(playerIndex).
            Select Case commandVerb
                ' These verbs address a loaded player by index and need (stationId, playerIndex);
                ' FadeOut adds a duration and FadeTo a duration and volume. The Count tests reject
                ' "at most", so FadeTo with three parameters fails because it needs four.
                Case PlayersCommandTypeEnum.Play, PlayersCommandTypeEnum.PlayToExtro, PlayersCommandTypeEnum.PlayToEnd, PlayersCommandTypeEnum.PlayPause, PlayersCommandTypeEnum.ReCue,
              PlayersCommandTypeEnum.Pause, PlayersCommandTypeEnum.Close, PlayersCommandTypeEnum.FadeOut, PlayersCommandTypeEnum.FadeTo
                    If parametersArray.Count <= 1 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex)")
                    ElseIf commandVerb = PlayersCommandTypeEnum.FadeOut AndAlso parametersArray.Count <= 2 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,fadeDurationMsec)")
                    ElseIf commandVerb = PlayersCommandTypeEnum.FadeTo AndAlso parametersArray.Count <= 3 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,fadeDurationMsec,volumePercentage)")
                    Else
                        ' Val reads the leading number of the text and gives 0 when there is none.
                        ' So "3" and "3abc" both address player 3, while "abc" becomes 0 and fails
                        ' the range check. The Double is then rounded into the Integer.
                        playerIndex = Val(parametersArray(1))
                        'check playerIndex
                        If Not IsInRange(playerIndex, 1, .MediaPlayers.NumberPlayers) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString)
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "invalid playerIndex:" & playerIndex.ToString)
                        End If
                        'check if player is not Empty
                        If .MediaPlayers.Players.Item(playerIndex).MediaId = 0 Then
                            ' MediaId 0 marks an empty player. Closing an empty player counts as
                            ' success because the wanted end state already holds; every other verb
                            ' here reports Failed.
                            If commandVerb = PlayersCommandTypeEnum.Close Then
                                '>>>*LogWrite>>>
                                WBDebug.ExitMethod("success, already closed")
                                '<<<*LogWrite<<<
                                Return New PerformResult(PerformResult.ResultEnum.Success, "no work to do: Not in player")
                            End If

                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("failed, player empty:" & playerIndex.ToString)
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Failed, "player empty")
                        End If
                    End If

                ' Item verbs add a mediaId at index 2: (stationId, playerIndex, mediaId).
                ' FadeOutItem then needs a duration, and FadeToItem a duration and a volume. A
                ' playerIndex of 0 or less means the player is found from the mediaId or, failing
                ' that, picked from the available ones.
                Case PlayersCommandTypeEnum.PlayItem, PlayersCommandTypeEnum.PlayItemToExtro, PlayersCommandTypeEnum.PlayItemToEnd, PlayersCommandTypeEnum.PlayPauseItem, PlayersCommandTypeEnum.CueItem,
              PlayersCommandTypeEnum.PauseItem, PlayersCommandTypeEnum.CloseItem, PlayersCommandTypeEnum.FadeOutItem, PlayersCommandTypeEnum.FadeToItem
                    If parametersArray.Count <= 2 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,mediaId)")
                    ElseIf commandVerb = PlayersCommandTypeEnum.FadeOutItem AndAlso parametersArray.Count <= 3 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,mediaId,fadeDurationMsec)")
                    ElseIf commandVerb = PlayersCommandTypeEnum.FadeToItem AndAlso parametersArray.Count <= 4 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,mediaId,fadeDurationMsec,volumePercentage)")
                    Else
                        playerIndex = Val(parametersArray(1))

                        'check media Id
                        mediaId = Val(parametersArray(2))
                        ' A mediaId of 0 is the empty-player marker used above, so it cannot name
                        ' an item; non-numeric text also lands here because Val returns 0.
                        If mediaId = 0 Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("failed, no mediaId specified")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Failed, "no mediaId specified")
                        End If

                        'lookup player number from playerIndex
                        If playerIndex <= 0 Then
                            ' Looks for the player that already holds this mediaId; a result of 0
                            ' or less is treated below as not loaded anywhere.
                            playerIndex = .MediaPlayers.GetPlayerIndexByMediaId(mediaId,,)
                        End If

                        ' CloseItem never reads the database. If a player was given or found, it
                        ' is range-checked and Exit Select jumps to the final Select. Otherwise
                        ' the item is in no player and there is nothing to close.
                        If commandVerb = PlayersCommandTypeEnum.CloseItem Then
                            If playerIndex > 0 Then
                                ' A given index must be checked here, because Exit Select skips
                                ' the range check at the end of this branch.
                                If Not IsInRange(playerIndex, 1, .MediaPlayers.NumberPlayers) Then
                                    '>>>*LogWrite>>>
                                    WBDebug.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString)
                                    '<<<*LogWrite<<<
                                    Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "invalid playerIndex:" & playerIndex.ToString)
                                End If
                                Exit Select
                            End If
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success, already closed")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success, "no work to do: Not in player")
                        End If

                        'get mediaItem
                        mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, , False, True)
                        ' Nothing means the id was not found in the media database; the further
                        ' arguments are passed positionally as shown.
                        If mediaItem Is Nothing Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("failed, mediaItem Not found:" & mediaId.ToString)
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Failed, "mediaItem Not found:" & mediaId.ToString)
                        End If

                        'resolve actual to play if item is a playlist
                        Dim contentType As MediaItem.ContentTypesEnum = mediaItem.ContentType
                        ' Only Group items need resolving. contentType takes the resolved item's
                        ' type, which decides the Command handling and the player type chosen
                        ' below. mediaItem itself stays the group and is what QuickPlayMediaItem
                        ' and QuickCueMediaItem receive.
                        Select Case contentType
                            Case MediaItem.ContentTypesEnum.Group
                                Dim resolvedToPlay As MediaEngCoreShared.ResolveActualMediaToPlayResults = MediaEngCoreShared.ResolveActualMediaToPlay(mediaItem)
                                ' A group that resolves to no playable item is reported as Failed
                                ' with the group's mediaId.
                                If resolvedToPlay.ItemToPlay Is Nothing Then
                                    '>>>*LogWrite>>>
                                    WBDebug.ExitMethod("failed, mediaItem was read as list, but could not resolve item to play:" & mediaId.ToString)
                                    '<<<*LogWrite<<<
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed, mediaItem was read as list, but could not resolve item to play:" & mediaId.ToString)
                                End If
                                contentType = resolvedToPlay.ItemToPlay.ContentType
                        End Select

                        ' Items of Command type are executed instead of loaded into a player, so
                        ' every path for them ends in this block and never reaches the final
                        ' Select.
                        If contentType = MediaItem.ContentTypesEnum.Command Then
                            ' Only PlayItemToEnd and PlayItem are accepted here. PlayItem just
                            ' starts execution and reports Success when PerformMediaItemCommand
                            ' returns an object. Any other verb returns the InvalidStationId code
                            ' with a message naming the verb.
                            If commandVerb = PlayersCommandTypeEnum.PlayItemToEnd Then
                                ' PlayItemToEnd waits for the command to finish.
                                ' GetAwaiter().GetResult() holds the calling thread for the whole
                                ' run and passes its PerformResult back unchanged. An exception
                                ' inside the task surfaces here directly rather than wrapped in an
                                ' AggregateException.
                                Dim result As PerformResult = PerformMediaItemCommandAsync(mediaItem, , mediaId).GetAwaiter().GetResult()
                                '>>>*LogWrite>>>
                                WBDebug.ExitMethod("result: " & result.ToString)
                                '<<<*LogWrite<<<
                                Return result
                            ElseIf commandVerb = PlayersCommandTypeEnum.PlayItem Then
                                'start execution of the Media Item and return the log id
                                If PerformMediaItemCommand(mediaItem, , mediaId) Is Nothing Then
                                    '>>>*LogWrite>>>
                                    WBDebug.ExitMethod("result: failed to start Executioner")
                                    '<<<*LogWrite<<<
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, "'Command' type Media Item could not be started")
                                Else
                                    '>>>*LogWrite>>>
                                    WBDebug.ExitMethod("result: Executioner started OK")
                                    '<<<*LogWrite<<<
                                    Return New PerformResult(PerformResult.ResultEnum.Success)
                                End If
                            Else
                                '>>>*LogWrite>>>
                                WBDebug.ExitMethod("failed, command not supported for MediaItems that are Commands:" & commandVerb.ToString)
                                '<<<*LogWrite<<<
                                Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "invalid command for 'Command' type Media Items:" & commandVerb.ToString)
                            End If
                        End If


                        'grab available player
                        'check if player is not Empty
                        If playerIndex <= 0 Then
                            ' With no player named and none already holding the item,
                            ' GetAvailablePlayerIndex chooses one for this contentType; 0 or less
                            ' means none was found.
                            playerIndex = .MediaPlayers.GetAvailablePlayerIndex(contentType)
                            If playerIndex <= 0 Then
                                '>>>*LogWrite>>>
                                WBDebug.ExitMethod("failed, no available Players")
                                '<<<*LogWrite<<<
                                Return New PerformResult(PerformResult.ResultEnum.Failed, "no available players")
                            End If
                        Else
                            'check playerIndex
                            If Not IsInRange(playerIndex, 1, .MediaPlayers.NumberPlayers) Then
                                '>>>*LogWrite>>>
                                WBDebug.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString)
                                '<<<*LogWrite<<<
                                Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, "invalid playerIndex:" & playerIndex.ToString)
                            End If
                        End If
                    End If

                ' CloseAll needs no index, but it sits after the at-least-one-parameter check, so
                ' the station parameter must still be present.
                Case PlayersCommandTypeEnum.CloseAll
                    'Close all players
                    With .MediaPlayers
                        Dim p As MediaPlayerBase
                        ' Only players reporting content are closed. Each Close result is ignored,
                        ' so the verb reports Success even if one of them fails, and an engine
                        ' with no players also succeeds.
                        For Each p In .Players.Values
                            If p.State.HasContent Then p.Close()
                        Next
                    End With
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success)

                ' SetVolume applies the level at once with no fade, and checks both ends of the
                ' index range itself instead of through IsInRange.
                Case PlayersCommandTypeEnum.SetVolume
                    If parametersArray.Count <= 2 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "parameters required: (stationId,playerIndex,volumePercentage)")
                    End If

                    playerIndex = Val(parametersArray(1))
                    ' 0 comes from missing or non-numeric text. No lookup by media is attempted
                    ' here, unlike the Item verbs.
                    If playerIndex <= 0 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, no player specified")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "no player specified")
                    End If

                    ' An index above NumberPlayers returns InvalidParameters, whereas the
                    ' player-index and Item branches use InvalidStationId for the same condition.
                    If playerIndex > .MediaPlayers.NumberPlayers Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString)
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "invalid playerIndex:" & playerIndex.ToString)
                    End If

                    Dim volumePlayer As MediaPlayerBase = .MediaPlayers.Players.Item(playerIndex)

                    Dim volumePercentage As Single = 100.0F
                    ' TryParse follows the current culture, so "50.5" and "50,5" may be read
                    ' differently on different machines; unparseable text returns Failed.
                    If Not Single.TryParse(parametersArray(2), volumePercentage) Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, couldn't understand volumePercentage")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "could not understand volumePercentage")
                    End If

                    ' With 0 and 100 as the limits, values such as 150 or -5 are rejected before
                    ' any player state changes.
                    If Not IsInRange(volumePercentage, 0.0F, 100.0F) Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, volumePercentage must be 0 to 100")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "volumePercentage must be 0 to 100")
                    End If

                    ' The parsed percentage is written directly, so "75" sets CurrentVolume to 75
                    ' whether or not the player is playing.
                    volumePlayer.CurrentVolume = volumePercentage
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success)

                ' PreviewMode takes (stationId, playerIndex, mode), where mode is REQUEST, FORCE
                ' or CLEAR in any letter case; the index checks mirror SetVolume.
                Case PlayersCommandTypeEnum.PreviewMode
                    If parametersArray.Count <= 2 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, missing parameters")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters,
                                        "parameters required: (stationId,playerIndex,previewMode: REQUEST/FORCE/CLEAR)")
                    End If

                    playerIndex = Val(parametersArray(1))
                    If playerIndex <= 0 Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, no player specified")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "no player specified")
                    End If

                    If playerIndex > .MediaPlayers.NumberPlayers Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, invalid playerIndex:" & playerIndex.ToString)
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "invalid playerIndex:" & playerIndex.ToString)
                    End If

                    Dim previewPlayer As MediaPlayerBase = .MediaPlayers.Players.Item(playerIndex)
                    Dim requestedPreviewMode As PlayerPreviewMode = PlayerPreviewMode.Unknown
                    ' Unparseable text leaves TryParse's failure value in requestedPreviewMode. A
                    ' parsed value with no matching case below falls out of this Select, and the
                    ' final Select's Case Else then reports UnknownVerb.
                    System.Enum.TryParse(Of PlayerPreviewMode)(parametersArray(2), True, requestedPreviewMode)

                    Select Case requestedPreviewMode
                        Case PlayerPreviewMode.Unknown
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("failed, couldn't understand previewMode")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Failed, "could not understand previewMode")
                        ' Clear drops both the pending request and the active preview flag.
                        Case PlayerPreviewMode.Clear
                            previewPlayer.RequestPreviewMode = False
                            previewPlayer.PreviewMode = False
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        ' Request always records the wish. It switches the player into preview at
                        ' once only when the player is Idle and not already previewing. Otherwise
                        ' only the request flag changes here.
                        Case PlayerPreviewMode.Request
                            previewPlayer.RequestPreviewMode = True
                            If previewPlayer.State.Status = MediaPlayerState.StatusEnum.Idle _
                            And Not previewPlayer.PreviewMode Then previewPlayer.PreviewMode = True
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        ' Force sets both flags whatever the player's current status.
                        Case PlayerPreviewMode.Force
                            previewPlayer.RequestPreviewMode = True
                            previewPlayer.PreviewMode = True
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                    End Select

                ' Any verb not handled by this Select or the first one ends here with UnknownVerb,
                ' including verb text that matched no member.
                Case Else
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed, unknown Command verb:" & objectVerb)
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, "unknown Command verb:" & objectVerb)
            End Select

            'get player being referred to 
            Dim player As MediaPlayerBase = .MediaPlayers.Players.Item(playerIndex)

            'handle command
            Select Case commandVerb
                ' By this point playerIndex has been validated or resolved above, so the player
                ' fetched is the one addressed. Play's Boolean result maps straight to Success or
                ' Failed.
                Case PlayersCommandTypeEnum.Play
                    '101
                    If player.Play() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
                    End If

                ' Both verbs start playback, then block this thread until the player loads a
                ' different MediaId or its status becomes Idle. PlayToExtro also stops once the
                ' current section reaches Extro. At 50 ms per poll, a three-minute item holds the
                ' call for about 180000 / 50 = 3600 checks.
                Case PlayersCommandTypeEnum.PlayToExtro, PlayersCommandTypeEnum.PlayToEnd
                    'for PlayToEnd, ignore the "END" setting, i.e. reset this player so that it will play to the end of the mediaItem 
                    Dim requiredMediaId = player.MediaId
                    ' requiredMediaId is captured before Play so the loop can see the player move
                    ' on to another item.
                    If Not player.Play Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play during " & commandVerb.ToString)
                    End If

                    'wait for Extro or start of next Item, (loop fixes "unable to exit for loop"
                    Do Until player.MediaId <> requiredMediaId _
                    Or player.State.Status = MediaPlayerState.StatusEnum.Idle
                        ' Relies on the CurrentSectionEnum order: every section at or after Extro
                        ' compares greater than or equal to it.
                        If commandVerb = PlayersCommandTypeEnum.PlayToExtro AndAlso player.State.CurrentSection >= MediaPlayerState.CurrentSectionEnum.Extro Then Exit Do

                        ' The 50 ms sleep bounds how late the return can be after the condition
                        ' changes, while the calling thread stays occupied.
                        Threading.Thread.Sleep(50)
                    Loop

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success)

                ' Pause's Boolean result maps straight to Success or Failed.
                Case PlayersCommandTypeEnum.Pause
                    '103
                    If player.Pause() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Pause")
                    End If

                ' Only a playing player is faded, starting at its current played position, so a
                ' fade of "1500" lasts 1.5 seconds. A player that is not playing is closed at once
                ' and reported as Success without checking Close's result. A refused Fade falls
                ' through to Failed.
                Case PlayersCommandTypeEnum.FadeOut
                    '104
                    If player.State.IsPlaying Then
                        ' Val gives 0 for non-numeric text, which makes a zero-length fade.
                        Dim fadeDurationMsec As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(2)))
                        If player.Fade(player.State.PlayedTimeActual, fadeDurationMsec, -1, 95) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        End If
                    Else
                        player.Close()
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success - Closed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to FadeOut")

                ' The duration comes from parameter 2 and the target level from parameter 3. For
                ' (…, 2000, 40), a playing player fades to 40 over two seconds, and any other
                ' player jumps straight to 40.
                Case PlayersCommandTypeEnum.FadeTo
                    '105
                    Dim fadeDurationMsec As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(2)))

                    Dim volumePercentage As Single = 0.0F
                    ' Unparseable volume text returns Failed before anything changes; the parse
                    ' follows the current culture as in SetVolume.
                    If Not Single.TryParse(parametersArray(3), volumePercentage) Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, volumePercentage must be 0 to 100")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "volumePercentage must be 0 to 100")
                    End If

                    If player.State.IsPlaying Then
                        ' The fade is tagged with the FadeTo reason; a False return falls through
                        ' to the Failed result below.
                        If player.FadeTo(player.State.PlayedTimeActual, fadeDurationMsec, volumePercentage, MediaPlayerState.VolumeChangeReasonEnum.FadeTo) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        End If
                    Else
                        player.CurrentVolume = volumePercentage
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success - set volume")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to FadeTo")

                ' ReCue's Boolean result maps straight to Success or Failed.
                Case PlayersCommandTypeEnum.ReCue
                    '106
                    If player.ReCue() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to ReCue")
                    End If

                ' While playing inside an active loop, the press completes the loop with the
                ' loop's JumpToEnd setting instead of toggling play and pause. The message
                ' "completed Loop" tells the caller which happened. If CompleteActiveLoop returns
                ' False, PlayPause is not tried and the verb reports Failed.
                Case PlayersCommandTypeEnum.PlayPause
                    '107
                    Dim activeLoop As MediaLoopTiming = player.State.ActiveLoop

                    If player.State.IsPlaying AndAlso activeLoop IsNot Nothing Then
                        If player.CompleteActiveLoop(activeLoop.JumpToEnd) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success, "completed Loop")
                        End If
                    ElseIf player.PlayPause() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to PlayPause")

                ' A player reaching Close here holds media, since empty players already returned
                ' during validation.
                Case PlayersCommandTypeEnum.Close
                    '108
                    If player.Close() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Close")
                    End If

                ' Passes the item (the group itself for Group items), the engine, the database and
                ' the resolved playerIndex to QuickPlayMediaItem; any non-Nothing return counts as
                ' Success.
                Case PlayersCommandTypeEnum.PlayItem
                    '201
                    If PlayoutCoreShared.QuickPlayMediaItem(mediaItem, , , , mediaEngine, My.Application.MyriadDatabase, playerIndex, True) IsNot Nothing Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to PlayItem:" & mediaId.ToString)
                    End If

                ' Plays the item as PlayItem does, then waits like PlayToExtro and PlayToEnd. It
                ' polls the MediaPlayerBase returned by QuickPlayMediaItem rather than
                ' Players(playerIndex).
                Case PlayersCommandTypeEnum.PlayItemToExtro, PlayersCommandTypeEnum.PlayItemToEnd
                    '202
                    'for PlayItemToEnd, ignore the "END" setting, i.e. reset this player so that it will play to the end of the mediaItem 
                    Dim mediaDetails As MediaPlayerBase = PlayoutCoreShared.QuickPlayMediaItem(mediaItem, , , , mediaEngine, My.Application.MyriadDatabase, playerIndex, True)

                    ' Nothing means the item was not played, so there is no player to wait on.
                    If mediaDetails Is Nothing Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play during " & commandVerb.ToString)
                    End If

                    ' Captured after the play call, so the loop ends when that player loads a
                    ' different item or goes Idle.
                    Dim requiredPlayerMediaId = mediaDetails.MediaId

                    'wait for Extro or start of next Item, (loop fixes "unable to exit for loop"
                    Do Until mediaDetails.MediaId <> requiredPlayerMediaId _
                    Or mediaDetails.State.Status = MediaPlayerState.StatusEnum.Idle
                        ' PlayItemToExtro also returns once the section reaches Extro;
                        ' PlayItemToEnd keeps waiting until the item is done.
                        If commandVerb = PlayersCommandTypeEnum.PlayItemToExtro AndAlso mediaDetails.State.CurrentSection >= MediaPlayerState.CurrentSectionEnum.Extro Then Exit Do
                        Threading.Thread.Sleep(50)
                    Loop

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("success")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Success)

                ' Pauses the player at the index resolved above; a failure message quotes the
                ' mediaId.
                Case PlayersCommandTypeEnum.PauseItem
                    '203
                    If player.Pause() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to PauseItem:" & mediaId.ToString)
                    End If

                ' Uses the same arguments as PlayItem but calls QuickCueMediaItem; a Nothing
                ' return reports Failed with the mediaId.
                Case PlayersCommandTypeEnum.CueItem
                    '204
                    If PlayoutCoreShared.QuickCueMediaItem(mediaItem, , , , mediaEngine, My.Application.MyriadDatabase, playerIndex, True) IsNot Nothing Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to CueItem:" & mediaId.ToString)
                    End If

                ' Same loop-completion rule as PlayPause, applied to the player resolved for the
                ' item.
                Case PlayersCommandTypeEnum.PlayPauseItem
                    '205
                    Dim activeLoop As MediaLoopTiming = player.State.ActiveLoop

                    If player.State.IsPlaying AndAlso activeLoop IsNot Nothing Then
                        If player.CompleteActiveLoop(activeLoop.JumpToEnd) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success, "completed Loop")
                        End If
                    ElseIf player.PlayPause() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to PlayPauseItem:" & mediaId.ToString)

                Case PlayersCommandTypeEnum.FadeOutItem
                    '206
                    If player.State.IsPlaying Then
                        ' The duration is parameter 3 here because parameter 2 is the mediaId; the
                        ' rest matches FadeOut, including closing a player that is not playing.
                        Dim fadeDurationMsec As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(3)))
                        If player.Fade(player.State.PlayedTimeActual, fadeDurationMsec, -1, 95) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        End If
                    Else
                        player.Close()
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success - closed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to FadeOutItem:" & mediaId.ToString)

                ' Duration is parameter 3 and volume parameter 4, one position later than FadeTo
                ' because of the mediaId. The split between playing and not playing is the same.
                Case PlayersCommandTypeEnum.FadeToItem
                    '207
                    Dim fadeDurationMsec As TimeSpan = TimeSpan.FromMilliseconds(Val(parametersArray(3)))

                    Dim volumePercentage As Single = 0.0F
                    If Not Single.TryParse(parametersArray(4), volumePercentage) Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed, volumePercentage must be 0 to 100")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "volumePercentage must be 0 to 100")
                    End If

                    If player.State.IsPlaying Then
                        If player.FadeTo(player.State.PlayedTimeActual, fadeDurationMsec, volumePercentage, MediaPlayerState.VolumeChangeReasonEnum.FadeTo) Then
                            '>>>*LogWrite>>>
                            WBDebug.ExitMethod("success")
                            '<<<*LogWrite<<<
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        End If
                    Else
                        player.CurrentVolume = volumePercentage
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success - set volume")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    End If

                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to FadeToItem:" & mediaId.ToString)

                ' CloseItem arrives through Exit Select with an index that was given or found from
                ' the mediaId and then range-checked; Close's Boolean result decides the outcome.
                Case PlayersCommandTypeEnum.CloseItem
                    '208
                    If player.Close() Then
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("success")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        '>>>*LogWrite>>>
                        WBDebug.ExitMethod("failed")
                        '<<<*LogWrite<<<
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to CloseItem:" & mediaId.ToString)
                    End If

                ' Reached by a verb that passed the validation Select but has no action here, such
                ' as a PreviewMode value with no matching case; the message carries the original
                ' verb text.
                Case Else
                    '>>>*LogWrite>>>
                    WBDebug.ExitMethod("failed, unknown command")
                    '<<<*LogWrite<<<
                    Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, "invalid verb:" & objectVerb)
            End Select
        End With
    End Function

End Class
End Namespace

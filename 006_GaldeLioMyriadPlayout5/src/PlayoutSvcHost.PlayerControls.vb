' Lets remote callers control playout: cue a favourite, play, pause, re-cue or close a numbered
' media player, play a media item by id, and set the current user. Each control method logs entry
' and exit and records a telemetry event. It then checks that the media engine exists (and, for
' media playback, the database) and that the player number passes IsInRange(1, NumberPlayers),
' before handing the action to the player object. Player-method failures reach the caller as a
' WebFaultException carrying ErrorData and HTTP 409 Conflict, while FavouritesCueItem signals
' failure by returning 0. Setting CurrentUser pushes the new value to every subscriber whose
' callback channel is open, and drops any subscriber whose callback throws.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web

Partial Public Class PlayoutSvcHost
    Implements INotifyPropertyChanged, IPlayoutDuplexSvc, IPlayoutSimpleSvc

#Region "Fields"


#End Region '// Fields

#Region "Properties"


#End Region '// Properties

#Region "Methods"


#Region "Iplayout Members"

	''' <summary>
	''' Returns the Reference of the player the favourite was cued into, or 0 on any failure. A
	''' positive favouriteIndex takes precedence and mediaId is only used when the index is 0 or
	''' negative. For example, favouriteIndex 3 with mediaId 120 searches only for Index = 3, so it
	''' returns 0 if no such entry exists, even when media 120 is in the set.
	''' </summary>
	Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Integer Implements IPlayoutSimpleSvc.FavouritesCueItem
		Const METHOD_NAME As String = NameOf(FavouritesCueItem)
		EnterMethod2(DebugMode.Normal, "")

		'// Telemetry
		MetricsWatcher.TrackEvent(METHOD_NAME, GetPropertiesFromPairsArray({NameOf(mediaId), mediaId.ToString}))

		' Unlike the Players methods below, a missing model is reported by returning 0 instead of
		' throwing a fault.
		If My.Application.Favourites Is Nothing Then
			ExitMethod2(DebugMode.Normal, "no Favourites model")
			Return 0
		End If

		Dim xFavourites = My.Application.Favourites
		Dim xFavourite As FavouriteItemViewModel = Nothing
		' With no current set, or with neither argument positive, xFavourite stays Nothing and the
		' not-found exit below is taken.
		If xFavourites.CurrentSet IsNot Nothing Then
			If favouriteIndex > 0 Then
				' FirstOrDefault takes the first match in list order, so duplicate indexes resolve
				' to the earliest entry.
				xFavourite = xFavourites.CurrentSet.FavouritesList.FirstOrDefault(Function(xItem) xItem.Index = favouriteIndex)
			ElseIf mediaId > 0 Then
				xFavourite = xFavourites.CurrentSet.FavouritesList.FirstOrDefault(Function(xItem) xItem.MediaId = mediaId)
			End If
		End If
		If xFavourite Is Nothing Then
			ExitMethod2(DebugMode.Normal, "favourite/mediaid not found")
			Return 0
		End If

		'// Cue the favourite
		Dim xPlayer = xFavourites.CueFavourite(xFavourite, playMode, True)
		' A failed cue is also reported as 0, so callers cannot tell it apart from a favourite
		' that was not found.
		If xPlayer Is Nothing Then
			ExitMethod2(DebugMode.Normal, "failed to cue")
			Return 0
		End If
		ExitMethod2(DebugMode.Normal, "played in " & xPlayer.Reference)
		Return xPlayer.Reference
	End Function

	''' <summary>
	''' Notification and broadcast happen only when the value changes. While _CurrentUser is
	''' Nothing, any assignment, including Nothing, counts as a change. Assigning an equal user a
	''' second time does nothing.
	''' </summary>
	Public Property CurrentUser As MyriadUser Implements IPlayoutSimpleSvc.CurrentUser
		Set(value As MyriadUser)
			If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
				_CurrentUser = value
				' Local property listeners are raised before the value is pushed to remote
				' subscribers.
				Me.NotifyPropertyChanged(NameOf(CurrentUser))
				Me.SendCurrentUser()
			End If
		End Set
		Get
			Return _CurrentUser
		End Get
	End Property

	''' <summary>
	''' Iterates over a copy of _ServiceSubscribers, so removing subscribers cannot disturb the
	''' enumeration. Subscribers whose callback channel is not Opened are skipped and kept. Any
	''' subscriber whose callback throws is collected and removed once the loop has finished.
	''' </summary>
	Private Sub SendCurrentUser()
		If _ServiceSubscribers Is Nothing Then Return
		Dim xTimedOutSubscribers As New List(Of PlayoutSvcSubscriber)
		For Each xSubscriber In New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
			With xSubscriber
				Try
					If .CallbackIComm.State = CommunicationState.Opened Then
						' The per-subscriber trace line is written only at maximum debug level.
						If ___BRDebug.DebugMode = DebugMode.Maximum Then
							Dim xMessage = $"Sending CurrentUser to '{ .Description}'"
							Append(xMessage)
						End If
						.Callback.CurrentUserChanged(_CurrentUser)
                        ' Reached only when the callback returned without throwing.
                        .HasCommunicated()
                    End If
				Catch ex As TimeoutException
					' Timeouts are caught separately only to log a distinct message; both catch
					' branches queue the subscriber for removal.
					xTimedOutSubscribers.Add(xSubscriber)
					TriggerHistoryItemEvent(ReportError("calling back 'CurrentUserChanged' for a subscriber because it timed-out", ex))
				Catch ex As Exception
					xTimedOutSubscribers.Add(xSubscriber)
					TriggerHistoryItemEvent(ReportError("calling back 'CurrentUserChanged' for a subscriber ", ex))

				End Try
			End With
		Next
		' Removal is deferred to this point so that the loop never modifies the collection it is
		' reading.
		RemoveFaultedSubscribers(xTimedOutSubscribers)
	End Sub


    ''' <summary>
    ''' Checks run in a fixed order: engine present, then player number via IsInRange(1,
    ''' NumberPlayers), then the call to the player. A False result from Play is returned to the
    ''' caller as an ordinary value. Only exceptions are turned into faults.
    ''' </summary>
    Public Function PlayersPlay(player As Integer) As Boolean Implements IPlayoutSimpleSvc.PlayersPlay
        Const METHOD_NAME As String = NameOf(PlayersPlay)
        EnterMethod2(DebugMode.Normal, $"player:{player}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            ' A missing engine is reported as 409 Conflict rather than as a server error.
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If
        With _MediaEngine
            If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
            End If

            Try
                ' The action is tagged with the MediaService source so the player can tell it came
                ' from this service.
                Dim xResult = .MediaPlayers.Players(player).Play(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService)
                ExitMethod2(DebugMode.Normal, $"result {xResult.ToString}")
                Return xResult
            Catch ex As Exception
                ReportError($"failed to Play", ex)
                ExitMethod2(DebugMode.Normal, $"failed")
                Throw New WebFaultException(Of ErrorData)(New ErrorData($"failed to Play ", ex.Message), Net.HttpStatusCode.Conflict)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Same guard-and-delegate sequence as PlayersPlay, but calls PlayPause and returns its Boolean
    ''' result.
    ''' </summary>
    Public Function PlayersPlayPause(player As Integer) As Boolean Implements IPlayoutSimpleSvc.PlayersPlayPause
        Const METHOD_NAME As String = NameOf(PlayersPlayPause)
        EnterMethod2(DebugMode.Normal, $"player:{player}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If
        With _MediaEngine
            If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
            End If

            Try
                Dim xResult = .MediaPlayers.Players(player).PlayPause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService)
                ExitMethod2(DebugMode.Normal, $"result {xResult.ToString}")
                Return xResult
            Catch ex As Exception
                ReportError($"failed to PlayPause", ex)
                ExitMethod2(DebugMode.Normal, $"failed")
                Throw New WebFaultException(Of ErrorData)(New ErrorData($"failed to PlayPause ", ex.Message), Net.HttpStatusCode.Conflict)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Same sequence as PlayersPlay, but calls ReCue on the chosen player.
    ''' </summary>
    Public Function PlayersReCue(player As Integer) As Boolean Implements IPlayoutSimpleSvc.PlayersReCue
        Const METHOD_NAME As String = NameOf(PlayersReCue)
        EnterMethod2(DebugMode.Normal, $"player:{player}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If
        With _MediaEngine
            If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
            End If

            Try
                Dim xResult = .MediaPlayers.Players(player).ReCue(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService)
                ExitMethod2(DebugMode.Normal, $"result {xResult.ToString}")
                Return xResult
            Catch ex As Exception
                ReportError($"failed to Recue", ex)
                ExitMethod2(DebugMode.Normal, $"failed")
                Throw New WebFaultException(Of ErrorData)(New ErrorData($"failed to Recue ", ex.Message), Net.HttpStatusCode.Conflict)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Same sequence as PlayersPlay, but calls Pause on the chosen player.
    ''' </summary>
    Public Function PlayersPause(player As Integer) As Boolean Implements IPlayoutSimpleSvc.PlayersPause
        Const METHOD_NAME As String = NameOf(PlayersPause)
        EnterMethod2(DebugMode.Normal, $"player:{player}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If
        With _MediaEngine
            If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
            End If

            Try
                Dim xResult = .MediaPlayers.Players(player).Pause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService)
                ExitMethod2(DebugMode.Normal, $"result {xResult.ToString}")
                Return xResult
            Catch ex As Exception
                ReportError($"failed to Pause", ex)
                ExitMethod2(DebugMode.Normal, $"failed")
                Throw New WebFaultException(Of ErrorData)(New ErrorData($"failed to Pause ", ex.Message), Net.HttpStatusCode.Conflict)
            End Try
        End With
    End Function

    ''' <summary>
    ''' Same sequence as PlayersPlay, but calls Close on the chosen player.
    ''' </summary>
    Public Function PlayersClose(player As Integer) As Boolean Implements IPlayoutSimpleSvc.PlayersClose
        Const METHOD_NAME As String = NameOf(PlayersClose)
        EnterMethod2(DebugMode.Normal, $"player:{player}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If
        With _MediaEngine
            If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
            End If

            Try
                Dim xResult = .MediaPlayers.Players(player).Close(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService)
                ExitMethod2(DebugMode.Normal, $"result {xResult.ToString}")
                Return xResult
            Catch ex As Exception
                ReportError($"failed to Close", ex)
                ExitMethod2(DebugMode.Normal, $"failed")
                Throw New WebFaultException(Of ErrorData)(New ErrorData($"failed to Close ", ex.Message), Net.HttpStatusCode.Conflict)
            End Try
        End With
    End Function

    ''' <summary>
    ''' A positive player plays the item in that player and returns the same number. A player of 0
    ''' or less quick-plays the item and returns the Reference of the player chosen. For example,
    ''' player 0 with mediaId 500 takes the quick-play branch. The database is checked before the
    ''' engine.
    ''' </summary>
    Public Function PlayersPlayMedia(player As Integer, mediaId As Integer) As Integer Implements IPlayoutSimpleSvc.PlayersPlayMedia
        Const METHOD_NAME As String = NameOf(PlayersPlayMedia)
        EnterMethod2(DebugMode.Normal, $"player:{player}, mediaId: {mediaId}")

        '// Telemetry
        MetricsWatcher.TrackEvent(METHOD_NAME)

        If _MyriadDatabase Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No database")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), Net.HttpStatusCode.Conflict)
        End If
        If _MediaEngine Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media engine")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), Net.HttpStatusCode.Conflict)
        End If

        '// Get the media item
        Dim xMediaItem = _MyriadDatabase.Media.ReadItem(mediaId, MediaItem.AdditionalInfoEnum.None, False, True)
        ' The media item is looked up before the player number is validated. A bad mediaId
        ' combined with a bad player number therefore reports "not a valid mediaItem".
        If xMediaItem Is Nothing Then
            ExitMethod2(DebugMode.Normal, $"No media Item found ")
            Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid mediaItem"), Net.HttpStatusCode.Conflict)
        End If

        '// Play the media
        If player > 0 Then
            With _MediaEngine
                If Not player.IsInRange(1, .MediaPlayers.NumberPlayers) Then
                    ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
                    Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), Net.HttpStatusCode.Conflict)
                End If
                ' PlayItem reports success as a Boolean; a False result is turned into a 409 fault
                ' just below.
                Dim xPlayItemOk = .MediaPlayers.Players(player).PlayItem(xMediaItem, New MediaPlayerBase.ItemParams(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.MediaService, MediaEngCoreShared.PlayMediaSourceEnum.MediaService))
                If Not xPlayItemOk Then
                    ExitMethod2(DebugMode.Normal, $"failed to Play")
                    Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to Play"), Net.HttpStatusCode.Conflict)
                End If
            End With
            ExitMethod2(DebugMode.Normal, $"returning player {player.ToString}")
            ' The returned value is the player number the caller supplied.
            Return player
        Else
            '// quickplay the media
            Dim xPlayer = PlayoutCoreShared.QuickPlayMediaItem(xMediaItem, QuickPlayMediaModeEnum.SinglePlay, MediaEngCoreShared.PlayMediaSourceEnum.MediaService, PlayerOrderSettings.ItemTypesEnum.NotSet, _MediaEngine, _MyriadDatabase, True)
            ' A Nothing result from QuickPlayMediaItem means no player took the item, and it is
            ' reported the same way as a failed PlayItem.
            If xPlayer Is Nothing Then
                ExitMethod2(DebugMode.Normal, $"failed to Play")
                Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to Play"), Net.HttpStatusCode.Conflict)
            End If
            ExitMethod2(DebugMode.Normal, $"returning player {xPlayer.Reference.ToString}")
            ' The caller learns which player was used from the Reference of the player
            ' QuickPlayMediaItem returned.
            Return xPlayer.Reference
        End If
    End Function

#End Region '// IPlayout Members

#End Region '// Methods

End Class

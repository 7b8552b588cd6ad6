' Builds and tears down media engines, reacts to their player and recorder events, guards user
' transport requests on players, and routes SmartInfo and item-information display requests.
' CreateSharedMediaEngine and CreateDedicatedMediaEngine follow the same order: load the profile,
' create players, then create recorders, then subscribe NewPlayLogsAvailableEvent. The shared
' engine is stored in MediaEngine, while the dedicated one is handed back to its caller.
' TerminateMediaEngine undoes this by terminating players, unsubscribing, flushing play logs and
' clearing MediaEngine when the shared engine is the one being ended. The handlers declared with
' Handles _MediaEngine only see events from the engine held in the _MediaEngine field.
Imports System.ComponentModel
Imports System.Windows
Imports Prism.Events
Imports Prism.Regions
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayout5.Layouts
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared

Partial Public Class Application
  Inherits System.Windows.Application
  Implements IAppCallback, INotifyPropertyChanged

#Region "Commands"

#End Region

#Region "Media Engine Creation/Destruction"

  ''' <summary>Creates the common mediaengine (first time for application)</summary>
  Friend Function CreateSharedMediaEngine(profileName As String, createPlayerType As MediaEngine.PlayerTypeEnum, remoteMediaEngineAddress As String) As Boolean
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")

    ' In VB a string compared with "" is also equal when it is Nothing, so a missing profile name
    ' fails here before any engine is built.
    If profileName = "" Then
      ___BRDebug.ReportError("loading the Media Engine because no profile was supplied", , SuppressApplicationMessageBoxes)
      ___BRDebug.ExitMethod2(DebugMode.Normal, "no profileName")
      Return False
    End If

    Dim newEngine As New MediaEngine

    With newEngine

      ' Profile loading must succeed before players can be created; on failure the new engine is
      ' dropped and MediaEngine keeps its previous value.
      If Not .LoadProfile(Nothing, profileName, "", SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to load Profile")
        Return False
      End If

      ' None is mapped to Local, so EngineType is never stored as None.
      If createPlayerType = MediaEngine.PlayerTypeEnum.None Then createPlayerType = MediaEngine.PlayerTypeEnum.Local

      .RemoteEngineAddress = remoteMediaEngineAddress
      .ApplicationGuid = _PlayoutSettings.Guid
      ' Only the shared engine sets StationId here; the dedicated engine keeps whatever the loaded
      ' profile provides.
      .StationId = -1
      If Not .CreatePlayers(createPlayerType, SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to create it's players")
        Return False
      End If

      ' If recorders fail, the players created just before are terminated so the discarded engine
      ' does not leave running players behind.
      If Not .CreateRecorders(SuppressApplicationMessageBoxes) Then
        .TerminatePlayers()
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to create it's recorders")
        Return False
      End If

      Me.EngineType = createPlayerType

      ' The play-log handler is attached only after every creation step has succeeded;
      ' TerminateMediaEngine removes it again.
      AddHandler .NewPlayLogsAvailableEvent, AddressOf Me.NewPlayLogsAvailableEvent
    End With

    ' Assigned last, so MediaEngine only ever receives a fully built engine and stays unchanged on
    ' any earlier failure.
    MediaEngine = newEngine

    ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    Return True
  End Function


  ''' <summary>Creates a Engine.</summary>
  ''' <remarks>If settingsFilenameSuffix is passed then engine loads the manually configured profile.</remarks>
  Friend Function CreateDedicatedMediaEngine(settingsFilenameSuffix As String) As MediaEngine
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")

    ' The profile name comes from SharedSettings rather than a parameter; missing settings or an
    ' empty name yields Nothing instead of an engine.
    If My.Application.SharedSettings Is Nothing OrElse My.Application.SharedSettings.ProfileName = "" Then
      ___BRDebug.ReportError("loading the Media Engine because no profile was supplied", , SuppressApplicationMessageBoxes)
      ___BRDebug.ExitMethod2(DebugMode.Normal, "no profileName")
      Return Nothing
    End If

    Dim newEngine As New MediaEngine

    With newEngine

      If Not .LoadProfile(Nothing, My.Application.SharedSettings.ProfileName, settingsFilenameSuffix, 4, 12, SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to load Profile")
        Return Nothing
      End If

      ' Dedicated engines are always local, and no remote address is set for them.
      Dim createPlayerType As MediaEngine.PlayerTypeEnum = MediaEngine.PlayerTypeEnum.Local
      .ApplicationGuid = _PlayoutSettings.Guid

      If Not .CreatePlayers(createPlayerType, SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to create it's players")
        Return Nothing
      End If

      If Not .CreateRecorders(SuppressApplicationMessageBoxes) Then
        .TerminatePlayers()
        ___BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to create it's recorders")
        Return Nothing
      End If

      AddHandler .NewPlayLogsAvailableEvent, AddressOf Me.NewPlayLogsAvailableEvent
    End With

    ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    ' The engine is not assigned to MediaEngine, so the Handles handlers in this class never see
    ' its events. The caller owns it and should pass it to TerminateMediaEngine so the play-log
    ' handler is removed.
    Return newEngine

  End Function

#Region "Remote MediaEngine Events"

  ''' <summary>
  ''' These three remote-connection handlers are intentionally empty subscriptions for the shared
  ''' engine.
  ''' </summary>
  Private Sub _MediaEngine_EngineConnectedEvent(engine As MediaEngine, playerType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineConnectedEvent
  End Sub

  Private Sub _MediaEngine_EngineDisconnectedEvent(engine As MediaEngine, playerType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineDisconnectedEvent
  End Sub

  Private Sub _MediaEngine_EngineFaultedEvent(engine As MediaEngine, playerType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineFaultedEvent
  End Sub
#End Region

#Region "MediaEngine Events"

  ''' <summary>Handle Player Events </summary>
  ''' <remarks></remarks>
  Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
    If player Is Nothing Or e Is Nothing Then Return

    With e
      Select Case .Action
        Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued
          ' Only a Cued event for a group item changes anything; all other cued items are ignored.
          If .MediaItem IsNot Nothing AndAlso .MediaItem.ContentType = MediaItem.ContentTypesEnum.Group Then
            With .MediaItem

              'set next media to play & update category row (CUE/CLOCK)
              Dim index As Integer = .RelatedMediaItems.FindIndex(Function(m) m.MediaId = player.MediaId)
              ' Advances to the related item after the one the player has cued, wrapping at the
              ' end. For example, with 3 related items and the player on index 2, the index
              ' becomes 3 and wraps to 0. If the player's MediaId is not in the list, FindIndex
              ' gives -1, which becomes 0, the first item.
              index += 1
              If index >= .RelatedMediaItems.Count Then
                index = 0
              End If
              .SelectedRelatedMediaItemIndex = index

              'update display time for a list
              .UpdateTimingFromRelated()
              ' The chosen index is written to the database so the next-to-play position is stored
              ' with the list item.
              MyriadDatabase.Media.WriteMediaListItemNextToPlay(.MediaId, .SelectedRelatedMediaItemIndex, SuppressApplicationMessageBoxes)

            End With
          End If

        Case MediaPlayerState.PlayerEventArgs.ActionEnum.PositionNotification
          ' NewValue2 is read as a media id; zero or negative values are ignored, and an id with
          ' no matching item does nothing.
          If e.NewValue2 > 0 Then
            ___BRDebug.Append($"MediaEngine.ActionEvent:PositionNotification '{e.NewValue2}'", DebugMode.Normal, DebugIndent.None)
            Dim foundItem As MediaItem = _MyriadDatabase.Media.ReadItem(CInt(e.NewValue2), , True, True)
            If foundItem IsNot Nothing Then
              ' The quick-play is started without being awaited, so the handler returns before
              ' playback is set up.
              QuickPlayMediaItemAsync(sender, New QuickPlayParams(foundItem,
                                      QuickPlayMediaModeEnum.Playdeck,
                                      MediaEngCoreShared.PlayMediaSourceEnum.eWeb,
                                      CType(-100, PlayerOrderSettings.ItemTypesEnum),
                                      True))
            End If
          End If

      End Select
    End With

  End Sub
#End Region

#Region "MediaRecorderEvents"
  Private Sub _MediaEngine_RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs) Handles _MediaEngine.RecorderActionEvent
    ' Only audio recorders are handled; events from any other device type are dropped.
    If recorderDevice Is Nothing OrElse Not TypeOf recorderDevice Is MediaRecorderAudio Then Exit Sub

    With CType(e, MediaRecorderAudio.RecorderEventArgs)
      Select Case .Action
        Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.eRecorded
          ' a recording has been made
          If Not .MediaItem Is Nothing Then

            Dim recordedItem As MediaItem = .MediaItem

            ' handle deleting recorded items marked for delete
            If recordedItem.MarkForDelete Then
              _MyriadDatabase.Media.DeleteItemAsync(recordedItem.MediaId, , SuppressApplicationMessageBoxes)
            End If
          End If

          DesktopAppShared.MediaItemRecorded(.MediaItem)
        Case MediaRecorderAudio.RecorderEventArgs.ActionEnum.eRecordToPersonalRange
          ' The second argument is True unless the request came from the playdeck. A result of
          ' zero or less means no free personal slot, so the event is marked Handled and nothing
          ' is recorded.
          Dim freeId As Integer = _MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, .ActionSource <> MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.ePlayDeck)
          If freeId <= 0 Then
            .Handled = True
            Return
          End If
          ' The original action source is carried into the recording request.
          Dim recordParams As New DesktopAppShared.RecordMediaItemParams With {.ActionSource = .ActionSource}
          DesktopAppShared.RecordMediaItem(freeId, recordParams)
      End Select
    End With
  End Sub

#End Region

  ''' <summary>
  ''' Every batch of new play logs starts an asynchronous database write for the engine that raised
  ''' it; the event arguments are not used.
  ''' </summary>
  Private Sub NewPlayLogsAvailableEvent(sender As MediaEngine, playLogsEventArgs As MediaEngine.NewPlayLogsAvailableEventArgs)
    DesktopAppShared.WritePlayLogsToDatabaseAsync(sender)
  End Sub

  Public Sub TerminateMediaEngine(engine As MediaEngine)
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")

    If engine Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "no mediaengine to unload")
      Return
    End If

    With engine
      ' Players are terminated before the handler is removed, and the final write then flushes any
      ' logs gathered up to termination.
      .TerminatePlayers()

      RemoveHandler .NewPlayLogsAvailableEvent, AddressOf Me.NewPlayLogsAvailableEvent
      DesktopAppShared.WritePlayLogsToDatabaseAsync(engine)
    End With
    ' Only the shared reference is cleared, and only when this exact instance is it; ending a
    ' dedicated engine leaves MediaEngine intact.
    If engine Is MediaEngine Then MediaEngine = Nothing
    ___BRDebug.ExitMethod2(DebugMode.Normal, "")
  End Sub


  Private Sub MediaPlayerPlayPauseToggle(player As MediaPlayerBase)
    ' No-op for a missing player, state or item, an item without length, or a player that is
    ' NotReady or Loading.
    If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength OrElse player.State.Status = MediaPlayerState.StatusEnum.NotReady OrElse player.State.Status = MediaPlayerState.StatusEnum.Loading Then Return
    player.PlayPause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
  End Sub

  Private Sub MediaPlayerPlay(player As MediaPlayerBase)
    ' Same guards as the toggle, plus skipping a player that is already Playing, so Play is never
    ' re-issued.
    If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength OrElse player.State.Status = MediaPlayerState.StatusEnum.NotReady OrElse player.State.Status = MediaPlayerState.StatusEnum.Loading OrElse player.State.Status = MediaPlayerState.StatusEnum.Playing Then Return
    player.Play(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
  End Sub

  Private Sub MediaPlayerPause(player As MediaPlayerBase)
    ' Pause is sent only while the player is Playing.
    If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength OrElse player.State.Status = MediaPlayerState.StatusEnum.NotReady OrElse player.State.Status <> MediaPlayerState.StatusEnum.Playing Then Return
    player.Pause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
  End Sub

  Private Sub MediaPlayerReCue(player As MediaPlayerBase)
    If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength Then Return

    With player
      ' A player that is already Cued is not re-cued.
      If .State.MediaItem Is Nothing OrElse Not .State.MediaItem.HasLength OrElse .State.Status = MediaPlayerState.StatusEnum.NotReady OrElse .State.Status = MediaPlayerState.StatusEnum.Cued Then Return
      .ReCue(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
    End With
  End Sub
  Private Sub MediaPlayerClose(player As MediaPlayerBase)
    If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength Then Return

    With player
      If .State.MediaItem Is Nothing OrElse Not .State.MediaItem.HasLength OrElse .State.Status = MediaPlayerState.StatusEnum.NotReady OrElse .State.Status = MediaPlayerState.StatusEnum.Loading Then Return
      ' A playing item cannot be closed when the user's preference forbids it; with no current
      ' user, the close goes ahead.
      If CurrentUser IsNot Nothing AndAlso (.State.Status = MediaPlayerState.StatusEnum.Playing And CurrentUser.Preferences.Players.PreventRunningMediaBeingClosed) Then Return
      .Close(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
    End With
  End Sub

#End Region

#Region "Commands"

  Public ReadOnly Property LogViewJumpHomeCommand As DelegateCommand
    Get
      Return _LogViewJumpHomeCommand
    End Get
  End Property

  Private Sub LogViewJumpHome()
    ' Jumps every LogView tile in the active layout to now; tiles whose view has not been created
    ' are skipped.
    For Each tile As Layout.LayoutScreen.Container.Tile In MainPlayoutWindow.LayoutManager.ActiveLayout.AllTilesOfViewType(Of LogView)()
      If tile.View Is Nothing Then Continue For
      DirectCast(tile.View, LogView).JumpToNowCommand.Execute(DelegateCommandCallerTypeEnum.LayoutTile)
    Next
  End Sub

  Public ReadOnly Property RecordIntoPersonalRangeCommand As DelegateCommand
    Get
      Return _RecordIntoPersonalRangeCommand
    End Get
  End Property

  Private Sub RecordIntoPersonalRange()
    If MyriadDatabase Is Nothing Then Return
    'returns   the next available personal range slot
    Dim freeId As Integer = MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, False)
    ' Unlike the recorder-event path, this always passes False and tags the request as a User
    ' action; no free slot means nothing happens.
    If freeId <= 0 Then Exit Sub
    Dim params As New DesktopAppShared.RecordMediaItemParams With {.ActionSource = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User}
    DesktopAppShared.RecordMediaItem(freeId, params)
  End Sub

#End Region

#Region "SmartInfo"

  ''' <summary>The SmartInfoEngines.</summary>
  ''' <remarks>Note this is the object containing 1 or more SmartInfoEngine objects.</remarks>
  Public Property SmartInfoEngines As SmartInfoEngines
    Get
      Return _SmartInfoEngines
    End Get
    Private Set
      ' Change notification is raised only when the value differs. While the field is Nothing,
      ' every assignment notifies, including another Nothing.
      If _SmartInfoEngines Is Nothing OrElse Not _SmartInfoEngines.Equals(Value) Then
        _SmartInfoEngines = Value
        NotifyPropertyChanged("SmartInfoEngines")
      End If
    End Set
  End Property

#Region "SmartInfo Display"

  Private Sub DisplaySmartInfoEventHandler(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs)
    ___BRDebug.EnterMethod2(DebugMode.Maximum, "")

    If Not AllowedFeatures.SmartInfo Then
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "SmartInfo feature disabled")
      Return
    End If

    If SmartInfoEngines Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "No Smart Info Engine")
      Return
    End If

    ' Loading is skipped when no SmartInfo tile is in the active layout, unless settings ask for
    ' information to be loaded always.
    If Not My.Application.PlayoutSettings.SmartInfo.AlwaysLoadInformation AndAlso MainPlayoutWindow.LayoutManager.ActiveLayout.AllTilesOfViewType(Of SmartInfoView)().Count = 0 Then
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "No Smart Info Tiles visible")
      Return
    End If

    ' The engine is picked by index and station, and its result is used without a Nothing check.
    Dim engine As SmartInfoEngine = SmartInfoEngines.GetEngine(e.EngineIndex, e.StationId, CmdLineSilent)

    ' Media item view models are tried first, then log item view models; any other item clears the
    ' display. The display calls are not awaited.
    Dim itemVM As MediaItemViewModel = TryCast(e.Item, MediaItemViewModel)
    If itemVM IsNot Nothing Then
      engine.DisplayMediaItemAsync(itemVM.MediaItem, False, False)
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Displayed MediaItemVM")
      Return
    End If

    Dim logItemVM As LogItemViewModel = TryCast(e.Item, LogItemViewModel)
    If logItemVM IsNot Nothing Then
      engine.DisplayLogItemAsync(e.StationId, logItemVM.LogItem, False, False)
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Displayed LogItemVM")
      Return
    End If

    engine.ClearDisplay()
    ___BRDebug.ExitMethod2(DebugMode.Maximum, "")
  End Sub
#End Region

#Region "Display Item Info"
  Private Sub DisplayItemInfoEventHandler(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplayInfoItemEventArgs)
    ___BRDebug.EnterMethod2(DebugMode.Maximum, "")

    'try to pick a MediaItemInfoModeless for the same station to add the new item on (otherwise make sure a new one is created)
    Dim existingInfoWindowForStation As MediaItemInformationWindow = Nothing
    ' Scans all open windows for an information window on the same station, restoring and focusing
    ' it. If several match, the last one found is reused. If showing or focusing throws, the error
    ' is swallowed and that window is not reused.
    For Each frame As Object In My.Application.Windows
      If TypeOf frame Is MediaItemInformationWindow Then
        Dim frameAsInfoForm As MediaItemInformationWindow = CType(frame, MediaItemInformationWindow)
        If frameAsInfoForm.InfoViewControl.StationId = e.StationId Then
          Try
            If Not frameAsInfoForm.IsVisible Then frameAsInfoForm.Show()
            If frameAsInfoForm.WindowState = WindowState.Minimized Then frameAsInfoForm.WindowState = WindowState.Normal
            frameAsInfoForm.Focus()
            existingInfoWindowForStation = CType(frame, MediaItemInformationWindow)
          Catch ex As Exception
          End Try
        End If
        frameAsInfoForm = Nothing
      End If
    Next

    ' A new window is owned by the sender's window and centred over it, so the sender must be a
    ' FrameworkElement for the casts to succeed.
    Dim infoMediaItem As MediaItem = TryCast(e.Item, MediaItem)
    If infoMediaItem IsNot Nothing Then
      If existingInfoWindowForStation Is Nothing Then
        existingInfoWindowForStation = New MediaItemInformationWindow(MyriadDatabase, e.StationId, MediaEngine, e.Qae) With {.Owner = Window.GetWindow(DirectCast(sender, DependencyObject))}
        HelperWpf.CenterOverElement(existingInfoWindowForStation, DirectCast(sender, FrameworkElement))
      End If
      existingInfoWindowForStation.DisplayItemAsync(infoMediaItem)
      existingInfoWindowForStation.Show()
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Displayed MediaItem")
      Return
    End If

    Dim infoLogItem As LogItem = TryCast(e.Item, LogItem)
    If infoLogItem IsNot Nothing Then
      If existingInfoWindowForStation Is Nothing Then
        existingInfoWindowForStation = New MediaItemInformationWindow(MyriadDatabase, e.StationId, MediaEngine, e.Qae) With {.Owner = Window.GetWindow(DirectCast(sender, DependencyObject))}
        HelperWpf.CenterOverElement(existingInfoWindowForStation, DirectCast(sender, FrameworkElement))
      End If
      existingInfoWindowForStation.DisplayLogItemAsync(infoLogItem, CType(1, MediaItemInfoHistoryDateTypeEnum))
      existingInfoWindowForStation.Show()
      ___BRDebug.ExitMethod2(DebugMode.Maximum, "Displayed LogItem")
      Return
    End If

    ' Items of any other type display nothing, although a matching existing window has already
    ' been brought forward above.
    ___BRDebug.ExitMethod2(DebugMode.Maximum, "")
  End Sub
#End Region

#End Region


  ''' <summary>
  ''' Currently lives in the Application because it's shared between windows.
  ''' </summary>
  Public Property Favourites As FavouritesModel
    Get
      Return _Favourites
    End Get
    Set(value As FavouritesModel)
      ' Unlike SmartInfoEngines, this setter raises no property-changed notification.
      _Favourites = value
    End Set
  End Property


#Region "First time launch setup"

  Private Function DoSetupWizard() As Boolean
    Dim wizard As New SetupWizard
    ' The splash is hidden while the modal wizard runs and restored once it closes.
    MainSplash.MakeInvisible()
    wizard.ShowDialog()
    MainSplash.MakeVisible()

    ' The method returns False when the wizard reports a False dialog result, so the caller can
    ' stop first-time setup.
    If Not wizard.DialogResult Then
      Return False
    Else
      Return True
    End If
  End Function

#End Region


#Region "Workspaces"
  ''' <summary>Gets the filename suffix for the stationInfo, eg for saving Location & LayoutManagement</summary>
  ''' <param name="stationInfo"></param>
  ''' <returns>Value returned, excluding extension</returns>
  Friend Function GetPerStationFilenameSuffix(ByVal stationInfo As StationInfo) As String
    ' Nothing is returned when either the station or the database is missing.
    If stationInfo Is Nothing OrElse MyriadDatabase Is Nothing Then Return Nothing

    ' The station id is padded to three digits. For example, database "Main" and station 7 give
    ' "Main-S007", which then passes through SanitiseFilename.
    Return SanitiseFilename($"{MyriadDatabase.DatabaseDescription.DBName}-S{stationInfo.StationId.ToString("000")}", "")
  End Function
#End Region


End Class

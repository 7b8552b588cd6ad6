' Shared desktop helpers that route tile events (edit, record, publish, import) from media grid
' views to editor windows, recorders, the Mixcloud publisher and the database importer. Media
' editor windows are pooled in a shared cache and hidden rather than closed, so they can be
' recycled. Recording has two halves: RecordMediaItem writes a red "Recording" placeholder and
' starts the recorder, and MediaItemRecorded finalises such an item and rewrites it with full
' information. File and Media Pack imports reserve media ids on the UI thread in small batches
' before importing each file. A global input preprocessor maps keyboard shortcuts to playout
' commands, gated by flags that the key-binding methods switch on and off.
Imports GaldeLio.Directory5
Imports GaldeLio.Common5
Imports GaldeLio.Publishing5.Mixcloud
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.SmoothStream5
Imports System.IO.Compression
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports CsvHelper

Partial Friend Class DesktopAppShared
    ''' <summary>
    ''' EditMediaItem checks this limit only before creating a new editor; recycling a hidden cached
    ''' editor is not limited by it.
    ''' </summary>
    Public Const MAX_SMOOTHEDITWINDOW_COUNT As Integer = 5

#Region "Public Shared Properties and Methods"

    ''' <summary>
    ''' Two event shapes lead to an editor, and both checks run independently. A grid-row event
    ''' carrying a MediaItemViewModel opens with the event's own EditType. A bare media-id event
    ''' opens in Edit mode, and only when the id is positive. An event of neither type does nothing.
    ''' </summary>
    Friend Shared Sub EditItemEventHandler(ByVal sender As IViewTileEditable, ByVal e As IViewTileEditable.EditItemEventArgs)
        If TypeOf e Is MediaGridView.EditMediaItemEventArgs Then
            With CType(e, MediaGridView.EditMediaItemEventArgs)
                If .Item IsNot Nothing Then
                    Dim model As MediaItemViewModel = CType(.Item, MediaItemViewModel)
                    If model.MediaItem IsNot Nothing Then
                        ' Window.GetWindow finds the window hosting the tile, which becomes the
                        ' owner if a new editor has to be created.
                        EditMediaItem(Window.GetWindow(sender), model.MediaItem.MediaId, .EditType)
                    End If
                End If
            End With
        End If
        If TypeOf e Is IViewTileEditable.EditMediaIdEventArgs Then
            With CType(e, IViewTileEditable.EditMediaIdEventArgs)
                If .MediaId > 0 Then EditMediaItem(Window.GetWindow(sender), .MediaId, EditMediaTypeEnum.Edit)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the editor showing mediaId, or Nothing when no database is open, the user may not
    ''' edit the item, or the window limit is reached. The order matters. An editor already showing
    ''' the same id is reused first. The edit permission is checked only when another editor is
    ''' needed. A cached Available editor is then recycled, and only as a last resort is a new one
    ''' created and added to the cache.
    ''' </summary>
    Private Shared Function EditMediaItem(ByVal parentWindow As Window, ByVal mediaId As Integer, editType As EditMediaTypeEnum) As SmoothEditWindow
        Const methodName As String = "EditMediaItem"

        EnterMethod(methodName, $"edit media id {ToInvariantString(mediaId)}")

        If My.Application?.MyriadDatabase Is Nothing Then
            ExitMethod(methodName, "No Myriad database open")
            Return Nothing
        End If

        ' A match is restored and focused instead of opening the same item twice. If focusing
        ' fails, the failure is reported but that editor is still returned.
        For Each editor As SmoothEditWindow In From w In My.Application.Windows Where TypeOf w Is SmoothEditWindow
            If Not editor?.MediaItem Is Nothing Then
                If editor.MediaItem.MediaId.Equals(mediaId) Then
                    Try
                        If editor.WindowState = WindowState.Minimized Then editor.WindowState = WindowState.Normal
                        editor.Focus()
                    Catch ex As Exception
                        ReportError($"bringing the existing SmoothEdit window for media item '{mediaId.ToString}' back into focus", ex)
                    End Try
                    ExitMethod(methodName, "Found existing SmoothEdit Window")
                    Return editor
                End If
            End If
        Next

        ' Before we start to reserve an SME, let's make sure we can actually EDIT it...
        If Not MyriadDatabaseCore5.DbCoreShared.CanEditMediaItem(mediaId, My.Application.CurrentUser) Then
            ExitMethod(methodName, "cannot edit item")
            Return Nothing
        End If

        ' Otherwise, create a new one....
        Dim state As SmoothEditorState = (From s In _SmoothEditorsCache Where s.State = SmoothEditorState.StateEnum.Available).FirstOrDefault
        Dim temp As String
        If state IsNot Nothing Then
            temp = "Reusing SME Window from Cache"
            Append(temp, DebugMode.Normal)

            ' Recycle an existing one....
            state.State = SmoothEditorState.StateEnum.InUse
            state.MediaId = mediaId
            With state.Window
                ' Reset the settings on this SME, which will make it take new settings if necessary....
                .LoadSettings()
                .Show()
                ' Ensure that the window is in Normal Mode. It might have been closed in 'Minimized' mode...
                If .WindowState = WindowState.Minimized Then
                    Try
                        .WindowState = WindowState.Normal
                    Catch
                    End Try
                End If
                ' A recycled window keeps the Owner it was created with; only a newly created
                ' window takes parentWindow as owner.
                .OpenMedia(mediaId, editType, True)
            End With
            ExitMethod(methodName, "Returning recycled Editor")
            Return state.Window
        Else
            ' Don't allow any more than MAX_SMOOTHEDITWINDOW_COUNT windows to be opened...
            If (From w In My.Application.Windows Where TypeOf w Is SmoothEditWindow).Count > MAX_SMOOTHEDITWINDOW_COUNT Then
                MessageBox.Show("You must close some existing Media Editor windows before you can open any more!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return Nothing
            End If

            temp = "Creating new SME Window, will add to Cache"
            Append(temp, DebugMode.Normal)
            Dim newState As New SmoothEditorState()
            newState.State = SmoothEditorState.StateEnum.InUse
            newState.Window = New SmoothEditWindow
            newState.MediaId = mediaId
            With newState.Window
                .Owner = parentWindow
                ' CloseDelegate sends the window's close through HandleSmoothEditClosing, which
                ' sets HideWindow so the cache entry survives for reuse.
                .CloseDelegate = AddressOf HandleSmoothEditClosing
                .Show()
                .OpenMedia(mediaId, editType, True)
            End With
            ' Only editors created here go into the cache, so each cache entry owns one editor
            ' window until TerminateSmoothEditors removes it.
            _SmoothEditorsCache.Add(newState)
            ExitMethod(methodName, "Returning New Editor")
            Return newState.Window
        End If
    End Function

    ''' <summary>
    ''' Editor pool. EditMediaItem adds entries and TerminateSmoothEditors removes them; in between,
    ''' each entry switches between InUse and Available.
    ''' </summary>
    Private Shared _SmoothEditorsCache As New List(Of SmoothEditorState)

    ''' <summary>
    ''' Pairs a pooled editor window with the media id it shows and whether it may be recycled. A
    ''' new entry starts as Available until EditMediaItem marks it InUse.
    ''' </summary>
    Private Class SmoothEditorState
        Public Window As SmoothEditWindow
        Public MediaId As Integer
        Public State As StateEnum = StateEnum.Available

        Public Enum StateEnum
            Available = 0
            InUse = 1
        End Enum
    End Class

    ''' <summary>
    ''' Runs through CloseDelegate when an editor closes. For a cached window it frees the entry,
    ''' resets its media id to 0 and sets HideWindow, so the window is hidden and kept. Focus then
    ''' returns to the owner window, and a focus failure is ignored. A window not found in the cache
    ''' is left alone.
    ''' </summary>
    Friend Shared Sub HandleSmoothEditClosing(ByVal sender As SmoothEditWindow, ByVal e As SmoothEditWindow.CloseDelegateArgs)
        Dim state As SmoothEditorState = (From s In _SmoothEditorsCache Where s.Window Is sender).FirstOrDefault
        If state IsNot Nothing Then
            state.State = SmoothEditorState.StateEnum.Available
            state.MediaId = 0
            e.HideWindow = True
            Try
                sender.Owner?.Focus()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' CloseDelegate is cleared first, because otherwise HandleSmoothEditClosing would turn the
    ''' Close into a hide. The loop walks a ToList copy because entries are removed from
    ''' _SmoothEditorsCache inside it, which would break an enumerator over the list itself.
    ''' </summary>
    Public Shared Sub TerminateSmoothEditors()
        For Each se As SmoothEditorState In _SmoothEditorsCache.ToList
            With se
                .Window.CloseDelegate = Nothing  ' Disable the close delegate here!
                Try
                    .Window.Close()
                Catch ex As Exception
                End Try
                ' Clearing the reference after Close drops the entry's hold on the window before
                ' the entry leaves the cache.
                .Window = Nothing
            End With
            _SmoothEditorsCache.Remove(se)
        Next
    End Sub


    ''' <summary>
    ''' Extracts a media id the same way as EditItemEventHandler and always calls RecordMediaItem
    ''' with default parameters. When no id was found it passes 0, and RecordMediaItem's
    ''' IsMediaIdValid check decides what happens.
    ''' </summary>
    Friend Shared Sub RecordItemEventHandler(ByVal sender As IViewTileEditable, ByVal e As IViewTileEditable.EditItemEventArgs)
        Dim mediaId As Integer = 0
        If TypeOf e Is MediaGridView.EditMediaItemEventArgs Then
            With CType(e, MediaGridView.EditMediaItemEventArgs)
                If .Item IsNot Nothing Then
                    Dim model As MediaItemViewModel = CType(.Item, MediaItemViewModel)
                    If model.MediaItem IsNot Nothing Then
                        mediaId = model.MediaItem.MediaId
                    End If
                End If
            End With
        End If
        If TypeOf e Is IViewTileEditable.EditMediaIdEventArgs Then
            With CType(e, IViewTileEditable.EditMediaIdEventArgs)
                If .MediaId > 0 Then mediaId = .MediaId
            End With
        End If
        RecordMediaItem(mediaId, Nothing)
    End Sub

    ''' <summary>
    ''' Options for RecordMediaItem. A Nothing argument is replaced by an instance with these
    ''' defaults: music content, permission check on, user action source, a device chosen
    ''' automatically and no forced start mode.
    ''' </summary>
    Friend Class RecordMediaItemParams
        Public ContentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.Music
        Public CheckPermissions As Boolean = True
        Public RecorderDevice As MediaDeviceBase = Nothing
        Public ActionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User
        Public ForceStartMode As AudioRecorderBase.RecordFileParams.StartModeEnum?
    End Class

    ''' <summary>
    ''' Starts recording into mediaId and returns True once the recorder accepted the request and
    ''' the placeholder item was written. The checks run in this order: open database, a recorder
    ''' device (from params or an available one for the content type), that device being a
    ''' MediaRecorderAudio, a valid media id, and, when requested, edit permission. Any failed check
    ''' returns False before anything is written.
    ''' </summary>
    Friend Shared Function RecordMediaItem(ByVal mediaId As Integer, ByVal params As RecordMediaItemParams) As Boolean
        Const methodName As String = "RecordMediaItem"

        EnterMethod(methodName, $"media id {ToInvariantString(mediaId)}")

        If My.Application.MyriadDatabase Is Nothing Then
            ExitMethod(methodName, "No Myriad database open")
            Return False
        End If
        Dim database As MyriadDatabase = My.Application.MyriadDatabase
        With database

            ' params may be Nothing
            If params Is Nothing Then params = New RecordMediaItemParams

            ' Check the parameters.....
            Dim recorder As MediaRecorderAudio
            With params
                If .RecorderDevice Is Nothing Then
                    ' The device found here is stored back into params, so the caller's params
                    ' object afterwards names the device actually used.
                    .RecorderDevice = My.Application.MediaEngine.MediaRecorders.GetAvailableDevice(.ContentType)
                    If .RecorderDevice Is Nothing Then
                        ExitMethod(methodName, "no device available")
                        Return False
                    End If
                End If
                ' ContentType is overwritten with the chosen device's type, so a caller-supplied
                ' ContentType only affects which device is looked up.
                .ContentType = .RecorderDevice.DeviceContentType
                ' A device that is not a MediaRecorderAudio is rejected, even when it was picked
                ' automatically.
                recorder = TryCast(.RecorderDevice, MediaRecorderAudio)
                If recorder Is Nothing Then
                    ExitMethod(methodName, "device is not a valid MediaRecorderAudio")
                    Return False
                End If
            End With

            ' Check the MediaId.....
            If Not .Media.IsMediaIdValid(mediaId) Then
                ExitMethod(methodName, "invalid MediaId")
                Return False
            End If

            If params.CheckPermissions Then
                If Not MyriadDatabaseCore5.DbCoreShared.CanEditMediaItem(mediaId, My.Application.CurrentUser) Then
                    ExitMethod(methodName, "cannot edit item")
                    Return False
                End If
            End If

            ' Get a MediaItem....
            Dim item As New MediaItem(mediaId, "Recording", TimeSpan.Zero)
            With item
                .UseCustomColors = True
                .BackColor = Colors.Red
                ' The artist entry names the recording user and the description names the machine,
                ' so the placeholder shows who is recording and where.
                If My.Application.CurrentUser IsNot Nothing Then .AddArtist(0, "By " & CType(My.Application.CurrentUser, Contact).Name)
                .ItemDescription = "On " & Environment.MachineName
                ' The audio path comes from the database's naming for this id and the configured
                ' new-audio format, and the same path becomes the recorder's output filename
                ' below.
                .MediaLocation = database.Media.GetItemFilename(.MediaId, database.DatabaseSettings.Media.NewAudioFormat.FormatType)
            End With

            Dim recParams As New AudioRecorderBase.RecordFileParams

            With recParams
                .Filename = item.MediaLocation
                ' Without a logged-in user, StartMode keeps the RecordFileParams default. With
                ' one, the user's level-trigger preference chooses between waiting for signal
                ' above LevelTriggerPercent and starting at once. ForceStartMode, when set,
                ' overrides both.
                If My.Application.CurrentUser IsNot Nothing Then
                    If My.Application.CurrentUser.Preferences.Recorders.UseLevelTrigger Then
                        .StartMode = AudioRecorderBase.RecordFileParams.StartModeEnum.WhenLevelTriggered
                        .LevelTriggerPercent = My.Application.CurrentUser.Preferences.Recorders.LevelTriggerPercent
                    Else
                        .StartMode = AudioRecorderBase.RecordFileParams.StartModeEnum.Immediately
                    End If
                End If
                If params.ForceStartMode.HasValue Then .StartMode = params.ForceStartMode.Value
                .DestinationFormat = database.DatabaseSettings.Media.NewAudioFormat.GetCopy
                .WritePeakFile = database.DatabaseSettings.Media.PeakFilesCreateWhileRecording
                ' When recording locally is configured, the recorder is given the system temp
                ' folder as its working path.
                If My.Application.MediaEngine.Settings.NewMedia.RecordMediaLocally Then
                    .RecordingTemporaryPath = IO.Path.GetTempPath()
                End If
            End With

            ' The item is written only after RecordItem succeeds, and then without additional
            ' information. MediaItemRecorded writes the same item again with
            ' AdditionalInfoEnum.All.
            If recorder.RecordItem(item, recParams, params.ActionSource) Then
                ' Successfully created a temporary media item
                ' write the item to the database, return ID of the commited item....
                .Media.WriteItem(item, MediaItem.AdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
                ' This should create a new entry in the MediaItems table - no need to call .SaveItemDuration or .AddItemToHistory, it shouldn't be played again until it's edited and published
                ExitMethod(methodName, "Success")
                Return True
            Else
                ExitMethod(methodName, "failed to record")
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Finalises a recorded item. It optionally detects the extro, renames a placeholder, writes
    ''' the item with full information, clears temporary file attributes, logs the creation and
    ''' broadcasts a notification. It returns False for a Nothing item, when no database is open, or
    ''' when the write fails.
    ''' </summary>
    Friend Shared Function MediaItemRecorded(ByVal item As MediaItem) As Boolean
        Const methodName As String = "MediaItemRecorded"

        EnterMethod(methodName)
        If item Is Nothing Then
            ExitMethod(methodName, "no media item")
            Return False
        End If
        If My.Application.MyriadDatabase Is Nothing Then
            ExitMethod(methodName, "No Myriad database open")
            Return False
        End If
        Dim database As MyriadDatabase = My.Application.MyriadDatabase
        With database
            With item
                ' Extro detection is skipped for time announcements and whenever
                ' AutoExtroRecordings is off in the database settings.
                If Not .ItemType = MediaItemTypes.TimeAnnouncement And database.DatabaseSettings.Media.AutoExtroRecordings Then
                    ' Attempt to find the Extro (dead-air at the end of a high-level recording)...
                    Dim progressWindow As ProgressBarWindow = Nothing
                    Append("scanning for extro", DebugMode.Normal)
                    ' The progress window appears only for recordings longer than 30 minutes. It
                    ' is built, shown and later closed on the UI thread through Dispatcher.Invoke.
                    If .TotalLength > TimeSpan.FromMinutes(30) Then
                        Application.Current.Dispatcher.Invoke(
                            Sub()
                                progressWindow = New ProgressBarWindow
                                With progressWindow
                                    With .Progress
                                        .CurrentActionCaption = "Detecting Extro..."
                                        .ShowSuccess = True
                                    End With
                                    .SetCenteredOverElement(Window.GetWindow(Application.Current.MainWindow))
                                    .Show()
                                    .Topmost = True
                                    .Focus()
                                End With
                            End Sub)
                    End If

                    Dim extroStart As TimeSpan
                    ' The scan itself runs on the calling thread inside AutoFindExtro.
                    Dim file As New Multimedia5.CopyAudioFile
                    ' Forwards scan progress into the window. It reads progressWindow directly,
                    ' which is why it is attached only when a window was created.
                    Dim progressHandler = Sub(percentComplete As Single, ByRef cancel As Boolean)
                                              With progressWindow.Progress
                                                  .CurrentActionProgress = percentComplete
                                                  If .Cancel Then Return
                                              End With
                                          End Sub
                    If progressWindow IsNot Nothing Then AddHandler file.ScanAudioProgressEvent, progressHandler
                    ' AutoFindExtro receives the audio path, the item's end point and the
                    ' configured threshold percentage, and returns the found position through the
                    ' ByRef extroStart.
                    Dim r As Multimedia5.CopyAudioFile.CopyResultEnum = file.AutoFindExtro(.MediaLocation, .MediaLength.End, database.DatabaseSettings.Media.AutoExtroThresholdPercent, extroStart)
                    ' The extro start is replaced only when the scan succeeded and found a
                    ' positive position; otherwise the item keeps its existing extro.
                    If r <> Multimedia5.CopyAudioFile.CopyResultEnum.ErrorAccessTempFolder AndAlso r = Multimedia5.CopyAudioFile.CopyResultEnum.Success AndAlso extroStart > TimeSpan.Zero Then
                        .Extro.Start = extroStart
                    End If
                    ' The handler is detached before the window is closed and cleared, so no
                    ' progress update can reach a closed window.
                    If progressWindow IsNot Nothing Then
                        RemoveHandler file.ScanAudioProgressEvent, progressHandler
                        Application.Current.Dispatcher.Invoke(
                            Sub()
                                progressWindow.Close()
                                progressWindow = Nothing
                            End Sub)
                    End If
                End If
                ' Only the placeholder title written by RecordMediaItem is replaced. The "g"
                ' format gives the current culture's short date and short time, and the red custom
                ' colour is dropped in favour of the default.
                If .ItemTitle.Equals("Recording") Then
                    .ItemTitle = $"Recorded {DateTime.Now.ToString("g")}"
                    .UseCustomColors = False
                    .BackColor = MediaItem.DefaultBackColor
                End If
            End With

            ' write the item to the database, return ID of the commited item....
            Dim flags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.DontLogHistory
            ' When application message boxes are suppressed, the write is asked to suppress its
            ' own error reporting too.
            If My.Application.SuppressApplicationMessageBoxes Then flags = flags Or MyriadMedia.WriteMediaItemFlags.SuppressErrors
            If .Media.WriteItem(item, MediaItem.AdditionalInfoEnum.All, flags) Then
                ' if the item was a recording, we need to 'strip' off the temporary attributes!
                Select Case item.ContentType
                    Case MediaItem.ContentTypesEnum.Music, MediaItem.ContentTypesEnum.Speech
                        ClearTemporaryFileAttribute(item.MediaLocation)
                        ' we should do the same with the peak data file too!
                        Dim peakFilename As String = Multimedia5.PeakFile.GetPeakFilename(item.MediaLocation)
                        ' An empty or Nothing peak filename compares as not greater than "", so no
                        ' attribute change is attempted.
                        If peakFilename > "" Then ClearTemporaryFileAttribute(peakFilename)
                End Select

                ' This should create a new entry in the MediaItems table....
                .Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.CreateNewAudio, item.MediaId, "", "", EventItem.DirectoryEventStatusEnum.Success)

                ' Fire off an Event to the Event Log...
                Dim event1 As New EventNotificationStructure(EventNotificationStructure.SourceEnum.Recorders, New RecordingSavedNotificationMessage(item.MediaId))
                ' The notification carries only the media id of the saved recording.
                My.Application.EventNotifier.SendNotification(event1)
                ExitMethod(methodName, "Success")
                Return True
            Else
                ExitMethod(methodName, "Failed to write item")
                Return False
            End If
        End With
    End Function


    ''' <summary>
    ''' Turns on general shortcut handling in CurInputManager_PreProcessInput. When a media engine
    ''' exists, it also adds an Alt+F12 binding to this window that closes recorder device 1. The
    ''' device is read once here, so the binding keeps pointing at whatever Devices(1) was at this
    ''' moment.
    ''' </summary>
    Friend Shared Sub AddKeyBindings(ByVal window As Window)
        EnterMethod("AddKeyBindings", $"Window: {TypeName(window)}")

        _GeneralKeyBindingsActive = True

        ' Close the Recording Device (Alt-F12)...
        If My.Application.MediaEngine IsNot Nothing Then
            Dim kb As New KeyBinding
            With kb
                .Command = MediaRecorderViewModel.CloseRecorderByUserCommand
                .CommandParameter = My.Application.MediaEngine.MediaRecorders.Devices(1)
                .Key = Key.F12
                .Modifiers = ModifierKeys.Alt
            End With
            window.InputBindings.Add(kb)
        End If

        ExitMethod("AddKeyBindings")
    End Sub

    Private Shared _GeneralKeyBindingsActive As Boolean
    ''' <summary>
    ''' Turns off general shortcut handling and clears all of the window's input bindings, not only
    ''' the one AddKeyBindings added. A Nothing window is tolerated.
    ''' </summary>
    Friend Shared Sub RemoveKeyBindings(ByVal window As Window)
        EnterMethod("RemoveKeyBindings")

        _GeneralKeyBindingsActive = False
        If Not window?.InputBindings Is Nothing Then window.InputBindings.Clear()

        ExitMethod("RemoveKeyBindings")
    End Sub

    ''' <summary>
    ''' Gates the Qae shortcuts (Pause, Ctrl+Backspace, Ctrl+Q, Ctrl+Shift+Q) in
    ''' CurInputManager_PreProcessInput. They stay off until EnableQaeKeyBindings runs.
    ''' </summary>
    Private Shared _QaeKeyBindingsActive As Boolean = False
    Friend Shared Sub EnableQaeKeyBindings()
        _QaeKeyBindingsActive = True
    End Sub
    Friend Shared Sub DisableQaeKeyBindings()
        _QaeKeyBindingsActive = False
    End Sub

    ''' <summary>
    ''' PreProcessInput sees every key before the focused element does, in every window of the
    ''' application. Each call adds another subscription, so every key would then be processed once
    ''' per call.
    ''' </summary>
    Friend Shared Sub InitialiseApplicationWideKeyHandler()
        AddHandler System.Windows.Input.InputManager.Current.PreProcessInput, AddressOf CurInputManager_PreProcessInput
    End Sub

    ''' <summary>
    ''' Narrows staged input down to KeyDown events, resolves the key, then tries the Qae shortcuts
    ''' followed by the general ones. A match runs a command, marks the key handled and returns. The
    ''' labels let a non-matching Qae key fall through to the general block, and let a rejected
    ''' general key skip to the end. Any exception is caught and dropped, so a failing command does
    ''' not escape into the input pipeline.
    ''' </summary>
    Private Shared Sub CurInputManager_PreProcessInput(ByVal sender As Object, ByVal e As PreProcessInputEventArgs)
        Try
            If e Is Nothing OrElse e.StagingItem Is Nothing OrElse e.StagingItem.Input Is Nothing Then Exit Sub

            ' This is the input event
            Dim input As InputEventArgs = e.StagingItem.Input
            Dim aKeyboardArgs As KeyboardEventArgs = TryCast(input, KeyboardEventArgs)
            If aKeyboardArgs Is Nothing Then Exit Sub
            Dim routedEvent As RoutedEvent = aKeyboardArgs.RoutedEvent
            Dim aKeyArgs As KeyEventArgs = TryCast(aKeyboardArgs, KeyEventArgs)
            If aKeyArgs Is Nothing Then Exit Sub

            If routedEvent Is Keyboard.KeyDownEvent Then
                ' While Alt is held WPF reports Key.System and puts the real key in SystemKey, so
                ' Alt+F12 arrives here as F12.
                Dim dwKey As Key = If(aKeyArgs.Key = Key.System, aKeyArgs.SystemKey, aKeyArgs.Key)
                Append($"KeyPressed: {dwKey}, Modifiers:{Keyboard.Modifiers}", DebugMode.Maximum)

                If _QaeKeyBindingsActive Then
                    Select Case dwKey
                        Case Key.Pause
                            My.Application?.ActiveStations.Values.FirstOrDefault?.Qae?.ToggleModeCommand.Execute()
                            ' Setting Handled stops ordinary key handlers further along from
                            ' acting on the same press.
                            aKeyArgs.Handled = True
                            Exit Sub
                        Case Key.Back
                            ' Ctrl+Backspace toggles the chain type only when Control is the sole
                            ' modifier. Plain Backspace and other combinations go on to the
                            ' general checks, so typing in text boxes keeps working.
                            If Keyboard.Modifiers <> ModifierKeys.Control Then GoTo GeneralPurposehandling
                            My.Application?.ActiveStations.Values.FirstOrDefault?.Qae?.ToggleCurrentItemChainTypeCommand?.Execute()
                            aKeyArgs.Handled = True
                            Exit Sub
                    End Select

                    ' Control must be held and other modifiers are allowed. Adding Shift selects
                    ' Pre-Cue instead of Go, and Go is told the reason is User.
                    If dwKey = Key.Q AndAlso (Keyboard.Modifiers And ModifierKeys.Control) <> 0 Then
                        If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then
                            ' Pre-CUE
                            My.Application?.ActiveStations.Values.FirstOrDefault?.Qae?.PreCueCommand?.Execute()
                        Else
                            My.Application?.ActiveStations.Values.FirstOrDefault?.Qae?.GoCommand?.Execute(QnxtAudioEngine.QaeGoReasonEnum.User)
                        End If
                        aKeyArgs.Handled = True
                        Exit Sub
                    End If

                End If

GeneralPurposehandling:
                If _GeneralKeyBindingsActive Then
                    ' Alt+F12 closes recorder device 1, and with Shift also saves it. This mirrors
                    ' the KeyBinding added by AddKeyBindings but works from any window while
                    ' general shortcuts are on.
                    If (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt AndAlso My.Application.MediaEngine IsNot Nothing And dwKey = Key.F12 Then
                        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                            MediaRecorderViewModel.CloseAndSaveRecorderByUserCommand.Execute(My.Application?.MediaEngine?.MediaRecorders?.Devices(1))
                        Else
                            MediaRecorderViewModel.CloseRecorderByUserCommand?.Execute(My.Application?.MediaEngine?.MediaRecorders?.Devices(1))
                        End If
                        aKeyArgs.Handled = True
                        Exit Sub
                    End If

                    ' Every shortcut in this block needs Control; any other required modifiers are
                    ' checked per key.
                    If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                        Select Case dwKey
                            ' Favourite indexes run from 1 to 20. Ctrl+0 fires 10 and Ctrl+Shift+0
                            ' fires 20, so 0 acts as the tenth key of each group.
                            Case Key.D0, Key.NumPad0
                                My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute(If((Keyboard.Modifiers And ModifierKeys.Shift) <> 0, 20, 10))
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.D1 To Key.D9
                                ' The index is the digit's offset from D1, plus 1, plus 10 with
                                ' Shift. Ctrl+3 gives 0 + 2 + 1 = 3, and Ctrl+Shift+3 gives 10 + 2
                                ' + 1 = 13. This relies on D1 to D9 being consecutive Key values.
                                My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute((If((Keyboard.Modifiers And ModifierKeys.Shift) <> 0, 10, 0)) + (dwKey - Key.D1) + 1)
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.NumPad1 To Key.NumPad9
                                ' Same mapping for the numeric keypad, measured from NumPad1.
                                My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute((If((Keyboard.Modifiers And ModifierKeys.Shift) <> 0, 10, 0)) + (dwKey - Key.NumPad1) + 1)
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.Home
                                ' Without the Database feature the key is left unhandled and skips
                                ' every remaining check.
                                If Not My.Application.AllowedFeatures.Database Then GoTo FunctionKeyHandle
                                My.Application?.LogViewJumpHomeCommand?.Execute()
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.Insert
                                ' Only with Alt-Ctrl-Shift, as a plain Ctrl-Insert is really nasty in a WebControl TextBox!
                                If Keyboard.Modifiers <> (ModifierKeys.Alt Or ModifierKeys.Control Or ModifierKeys.Shift) Then GoTo FunctionKeyHandle
                                My.Application?.RecordIntoPersonalRangeCommand?.Execute()
                                aKeyArgs.Handled = True
                                Exit Sub
                            ' Ctrl with a function key drives players only when legacy shortcuts
                            ' are off. The keys form groups of three per player, F1-F3 for player
                            ' 1 up to F10-F12 for player 4. Within a group the keys are play/pause
                            ' toggle, re-cue and close.
                            Case Key.F1 To Key.F12
                                If My.Application.MediaEngine IsNot Nothing AndAlso Not My.Application.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts Then
                                    Select Case dwKey
                                        Case Key.F1, Key.F4, Key.F7, Key.F10
                                            ' The player number is the group index. F7 gives (F7 -
                                            ' F1) \ 3 + 1 = 6 \ 3 + 1 = 3, and Shift adds 4, so
                                            ' Ctrl+Shift+F7 targets player 7.
                                            Dim i As Integer = ((dwKey - Key.F1) \ 3) + 1
                                            If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then i += 4
                                            My.Application.MediaPlayerPlayPauseToggleCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                            aKeyArgs.Handled = True
                                            Exit Sub
                                        Case Key.F2, Key.F5, Key.F8, Key.F11
                                            ' Same grouping measured from F2: F11 gives 9 \ 3 + 1
                                            ' = 4, or 8 with Shift.
                                            Dim i As Integer = ((dwKey - Key.F2) \ 3) + 1
                                            If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then i += 4
                                            My.Application.MediaPlayerReCueCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                            aKeyArgs.Handled = True
                                            Exit Sub
                                        Case Key.F3, Key.F6, Key.F9, Key.F12
                                            ' Same grouping measured from F3: F12 gives 9 \ 3 + 1
                                            ' = 4, or 8 with Shift.
                                            Dim i As Integer = ((dwKey - Key.F3) \ 3) + 1
                                            If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then i += 4
                                            My.Application.MediaPlayerCloseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                            aKeyArgs.Handled = True
                                            Exit Sub
                                    End Select
                                End If
                        End Select
                    ElseIf My.Application.MediaEngine IsNot Nothing And My.Application.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts Then
                        Select Case dwKey
                            Case Key.F1, Key.F5, Key.F9
                                ' play
                                Dim i As Integer = ((dwKey - Key.F1) \ 4) + 1
                                If Keyboard.Modifiers = ModifierKeys.Shift Then i += 3
                                My.Application.MediaPlayerPlayCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.F2, Key.F6, Key.F10
                                ' pause
                                Dim i As Integer = ((dwKey - Key.F2) \ 4) + 1
                                If Keyboard.Modifiers = ModifierKeys.Shift Then i += 3
                                My.Application.MediaPlayerPauseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.F3, Key.F7, Key.F11
                                ' re-cue
                                Dim i As Integer = ((dwKey - Key.F3) \ 4) + 1
                                If Keyboard.Modifiers = ModifierKeys.Shift Then i += 3
                                My.Application.MediaPlayerReCueCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                aKeyArgs.Handled = True
                                Exit Sub
                            Case Key.F4, Key.F8, Key.F12
                                Dim i As Integer = ((dwKey - Key.F4) \ 4) + 1
                                If Keyboard.Modifiers = ModifierKeys.Shift Then i += 3
                                My.Application.MediaPlayerCloseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(i))
                                aKeyArgs.Handled = True
                                Exit Sub
                        End Select
                    End If
                End If
' Reached when no shortcut matched or a GoTo rejected the key; the event goes on through WPF
' unhandled.
FunctionKeyHandle:
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The shared WebClient used by DownloadMediaPackAsync. Its event handlers report into
    ''' _WebDownloadProgressItem, and both fields are replaced at the start of each download.
    ''' </summary>
    Private Shared WithEvents _WebClient As Net.WebClient
    Private Shared _WebDownloadProgressItem As ProgressItem
    Private Shared Sub _WebClient_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles _WebClient.DownloadFileCompleted
        ' Marks the download item successful only when the transfer was neither cancelled nor
        ' ended with an error. DownloadMediaPackAsync also sets success once its await completes.
        If Not e.Cancelled And e.Error Is Nothing Then _WebDownloadProgressItem.Success = ProgressItem.SuccessEnum.Success
    End Sub
    Private Shared Sub _WebClient_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles _WebClient.DownloadProgressChanged
        ' Turns the byte counts into a whole percentage by truncating: 1,500,000 of 4,000,000
        ' bytes gives 37.5, stored as 37.
        Dim pBytesReceived As Double = Double.Parse(e.BytesReceived.ToString)
        Dim pTotalBytesToReceice As Double = Double.Parse(e.TotalBytesToReceive.ToString)
        Dim percentage As Double = (pBytesReceived / pTotalBytesToReceice) * 100
        _WebDownloadProgressItem.Progress = Integer.Parse(Math.Truncate(percentage).ToString)
    End Sub

    ''' <summary>
    ''' Publishes a media tile's audio to Mixcloud. It resolves the station and its stored Mixcloud
    ''' settings, lets the user edit the upload in the publisher's dialog, checks authorisation,
    ''' then uploads with a docked progress bar. As an Async Sub it returns to the event source at
    ''' the first Await, so the raiser cannot observe completion; failures are reported from inside.
    ''' </summary>
    Public Shared Async Sub PublishItemEventHandlerAsync(sender As IViewTileEditable, e As IViewTileEditable.PublishItemEventArgs)
        Const MethodName As String = "PublishItemEventHandlerAsync"

        EnterMethod(MethodName)
        If Not TypeOf e.Item Is MediaItemViewModel Then
            ExitMethod(MethodName, "no media item")
            Exit Sub
        End If

        Dim model As MediaItemViewModel = e.Item
        If model?.MediaItem Is Nothing Then
            ExitMethod(MethodName, "empty media item")
            Exit Sub
        End If

        ' Get the Station Id, or just use 0...
        Dim stationId As Integer = 0
        ' A negative StationId on the sender falls back to the first active station, or to 0 when
        ' no station is active.
        If sender.StationId >= 0 Then
            stationId = sender.StationId
        ElseIf My.Application.ActiveStations.Values.FirstOrDefault IsNot Nothing Then
            stationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
        End If

        ' Get the Station Settings for this Station...
        Dim ss As StationSettings = CType(sender, IViewTileDatabase).MyriadDatabase.GetStationSettings(stationId, False)
        If ss Is Nothing Then
            ExitMethod(MethodName, "No station settings found")
            Exit Sub
        End If

        Dim settings As New MixcloudSettings()
        ' Settings are stored per station as JSON. A missing, empty or unparsable value leaves
        ' default MixcloudSettings. IsEdited is cleared after loading, so only changes made during
        ' this publish make the Finally block write the settings back.
        Dim json As String = ss.StringSetting("Publish.MixcloudSettings.1", "")
        If json > "" Then
            Try
                settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MixcloudSettings)(json)
                If settings Is Nothing Then settings = New MixcloudSettings
                settings.IsEdited = False
            Catch ex As Exception
            End Try
        End If

        Dim publisher As New MixcloudPublisher(settings)

        Dim itemdetails As New MixcloudUpload
        With model
            itemdetails.Name = .ItemTitle
            itemdetails.AudioFile = .MediaItem.MediaLocation
            ' The audio file is fixed to the item's media location, so its filename editor is
            ' hidden in the dialog.
            itemdetails.ShowAudioFilenameEditor = False
            Dim images As List(Of MediaImage) = CType(sender, IViewTileDatabase).MyriadDatabase.Media.ReadItemImages(.MediaId, True)
            If images IsNot Nothing AndAlso images.Count > 0 Then
                ' Only the first image returned for the item becomes the upload picture; an item
                ' without images uploads without one.
                itemdetails.PictureFilename = images(0).Location
            End If
            itemdetails.Description = .ItemSubTitle
        End With

        With publisher
            .ParentElement = sender
            ' Without complete permission information, CanEditSettings keeps the publisher's
            ' default.
            If sender?.CurrentUser?.MyriadPermissions?.General IsNot Nothing Then .CanEditSettings = sender.CurrentUser.MyriadPermissions.General.CanEditDatabaseSettings
            .SilentMode = False
            Try
                ' A False from EditItem ends the publish without uploading. An exception from the
                ' dialog closes itemdetails before leaving.
                If Not .EditItem(itemdetails) Then
                    ExitMethod(MethodName, "edit dialog returned false")
                    Exit Sub
                End If
            Catch ex As Exception
                itemdetails.Close()
                ExitMethod(MethodName, "failed to edit item to publish")
                Exit Sub
            End Try
        End With

        ' Authorisation is checked only after the user has filled in the upload details. Failing
        ' it closes them and stops before any progress bar is requested.
        If Not Await publisher.CheckIsAuthorisedAsync(False) Then
            itemdetails.Close()
            ExitMethod(MethodName, "Mixcloud not authorised")
            Exit Sub
        End If

        ' Get a Background Task for rhe operation...
        Dim progress As ProgressClass = My.Application.RequestDockedProgressBar(sender, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        progress.MultiLineCaption = $"Publishing '{itemdetails.Name}' to Mixcloud"
        ' The publisher reports upload progress into the docked bar through this reference; the
        ' Finally block detaches it again.
        publisher.Progress = progress

        My.Application.DisplayDockedProgressBar(sender, progress)
        ' Success and failure are both logged to the directory, and the success message appears
        ' only when PublishItemAsync returns True. The Exit Sub in the Catch still runs the
        ' Finally. So, on every way out of this Try, edited settings are saved, itemdetails is
        ' closed and the docked bar is released.
        Try
            Dim Success As Boolean = Await publisher.PublishItemAsync(itemdetails)
            My.Application.AddEventToDirectoryAsync(New EventItem(2002, 61, "Publish to Mixcloud", If(Success, EventItem.DirectoryEventStatusEnum.Success, EventItem.DirectoryEventStatusEnum.Failure)))
            If Success Then MessageBox.Show($"Your media item '{itemdetails.Name}' has been successfully published!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            My.Application.AddEventToDirectoryAsync(New EventItem(2002, 61, "Publish to Mixcloud", EventItem.DirectoryEventStatusEnum.Failure))
            ReportError($"publishing the Media Item '{model.MediaItem.Summary}'", ex)
            ExitMethod(MethodName, "failed to publish")
            Exit Sub
        Finally
            If settings.IsEdited Then
                ss.StringSetting("Publish.MixcloudSettings.1", "") = Newtonsoft.Json.JsonConvert.SerializeObject(settings)
                settings.IsEdited = False
            End If
            itemdetails.Close()
            publisher.Progress = Nothing
            My.Application.ReleaseDockedProgressBar(sender, progress)
        End Try

        ExitMethod(MethodName)
    End Sub


    ''' <summary>
    ''' The ImportFilesEventHandler() routine does the work of importing new media items onto the Mediawall.
    ''' </summary>
    ''' <remarks>
    ''' This is the handler that gets called when an "ImportFiles" event for MediaGridView is triggered. The MediaGridView class is
    ''' designed to be generic, and can only provide an implementation to invoke the event. This routine provides the actual implementation
    ''' or handling of this event. Therefore any calls to import media files, whether it's via Drag &amp; Drop, a Copy/Paste from SMX or from
    ''' the keyboard short cut ('F7' import from hardware) must use the same method, so it's easier to point them all to this method.
    ''' 
    ''' This should be considered a later, new version of the old 'ImportAudioFileToMediaWall' routine used by MediaWall, which is 
    ''' deprecated.
    ''' </remarks>
    Friend Shared Async Sub ImportFilesEventHandlerAsync(sender As IViewTileEditable, e As IViewTileEditable.ImportFilesEventArgs)
        Const methodName = "ImportFilesEventHandler"

        ' Nothing is imported unless there are files, a database is open and StartMediaId is
        ' valid.
        If e Is Nothing OrElse e.FilesToImport Is Nothing OrElse e.FilesToImport.Count = 0 OrElse My.Application.MyriadDatabase Is Nothing OrElse Not My.Application.MyriadDatabase.Media.IsMediaIdValid(e.StartMediaId) Then Exit Sub

        ' Files whose GetFileLength is 0 or less are dropped. Walking backwards keeps RemoveAt
        ' from shifting entries that have not yet been checked.
        For idx = e.FilesToImport.Count - 1 To 0 Step -1
            If GetFileLength(e.FilesToImport(idx).Filename) <= 0 Then e.FilesToImport.RemoveAt(idx)
        Next
        If e.FilesToImport.Count = 0 Then Exit Sub

        ' Checks the contiguous range the files would occupy: 3 files starting at id 100 check ids
        ' 100 to 102. A Nothing result aborts the import.
        Dim idsInUse As List(Of Integer) = My.Application.MyriadDatabase.Media.ReadIdsInUse(e.StartMediaId, e.StartMediaId + e.FilesToImport.Count - 1, False, True)
        If idsInUse Is Nothing Then Exit Sub

        Dim overwriteExisting As Boolean = False
        If idsInUse.Count > 0 Then
            Dim msg As String = ""
            ' A single file gets a simpler question; several files get a message giving how many
            ' ids in the range are taken.
            If e.FilesToImport.Count = 1 Then
                ' If we're only importing a single item, we can simply prompt the user to REPLACE the existing item, or skip to the NEXT one....
                msg = $"Media Id {e.StartMediaId.ToString} is already in use, do you want to overwrite it (clicking 'No' will skip to the next available empty media Item)?"
            Else
                msg = $"You have asked to import {e.FilesToImport.Count.ToString} files, starting at Media Id {e.StartMediaId.ToString}, however at least {idsInUse.Count.ToString} are already in use.{vbCrLf}{vbCrLf}Do you want to overwrite existing items (clicking 'No' will skip to the next available empty media Item)?"
            End If

            ' The prompt runs on the UI thread. Yes sets overwriteExisting, which the lambda
            ' captures. No, which is also the default button, keeps it False, so ImportFilesAsync
            ' moves past used ids. Cancel aborts.
            Dim response As MessageBoxResult = Await Application.Current.Dispatcher.InvokeAsync(
                Function()
                    Dim result As MessageBoxResult = MessageBox.Show(Window.GetWindow(sender), msg, "Import files onto MediaWall", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.No)
                    If result = MessageBoxResult.Yes Then overwriteExisting = True
                    Return result
                End Function)
            If response = MessageBoxResult.Cancel Then Exit Sub
            ' Otherwise, clicking 'No' will mean that any EXISTING items will be skipped over....
        End If

        Await ImportFilesAsync(e, overwriteExisting)
        ' Wait a bit...
        System.Threading.Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Count of entries past the current one that ImportFilesAsync prepares in each batch. The
    ''' batch loop includes both ends, so up to five entries are reserved and given progress bars at
    ''' a time.
    ''' </summary>
    Private Const MAX_IMPORT_PROGRESSCOUNT As Int16 = 4

    ''' <summary>
    ''' Imports e.FilesToImport in order. For each file it first reserves ids and prepares progress
    ''' bars for a window of upcoming files on the UI thread. It then imports the current file by
    ''' extension, a .zip as a transport file and anything else as a media file, and removes that
    ''' file's progress bar. If the loop stops early, ids reserved for the rest are released. Only
    ''' failed preconditions return False; each file's outcome is left in its Success flag.
    ''' </summary>
    Friend Shared Async Function ImportFilesAsync(ByVal e As IViewTileEditable.ImportFilesEventArgs, ByVal overwriteExisting As Boolean) As Task(Of Boolean)
        Const methodName As String = "ImportFilesAsync"

        If e Is Nothing OrElse e.FilesToImport Is Nothing OrElse e.FilesToImport.Count = 0 Then Return False
        If My.Application.MyriadDatabase Is Nothing Then Return False
        ' Files that already carry a MediaId ignore StartMediaId. Only when some file has MediaId
        ' 0 must the start id be valid to allocate from.
        If e.FilesToImport.Any(Function(f) f.MediaId = 0) And Not My.Application.MyriadDatabase.Media.IsMediaIdValid(e.StartMediaId) Then Return False
        With My.Application.MyriadDatabase
            ' Get a GENERAL progress to show how many of X items have been processed....
            Dim parentProgress As ProgressClass = Nothing
            Dim startMediaId As Integer = e.StartMediaId
            Dim counter As Integer = 0
            For counter = 0 To e.FilesToImport.Count - 1
                Dim newParams As ImportFileDetailsClass = e.FilesToImport(counter)
                ' A per-iteration copy of counter for the lambda below to start its window from.
                Dim batchStart As Integer = counter

                ' Reserve the next few items in the database (on the UI thread), so they don't get displayed until they are successfully imported....
                Dim reserved As Boolean = Await Application.Current.Dispatcher.Invoke(
                    Async Function() As Task(Of Boolean)
                        If parentProgress IsNot Nothing Then My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Remove(parentProgress)
                        Dim idx As Integer = batchStart
                        ' The window covers batchStart to batchStart + MAX_IMPORT_PROGRESSCOUNT,
                        ' both included. Entries from an earlier window already have a MediaId and
                        ' Params, so each later pass prepares only the entry that has just
                        ' entered. With 8 files, the first pass prepares entries 0 to 4 and the
                        ' second pass only entry 5.
                        Do Until idx >= e.FilesToImport.Count Or idx > batchStart + MAX_IMPORT_PROGRESSCOUNT
                            Dim fileDetails As ImportFileDetailsClass = e.FilesToImport(idx)
                            ' Only entries without an id take one from startMediaId; entries given
                            ' a MediaId by the caller are neither checked nor reserved here.
                            If fileDetails.MediaId = 0 Then
                                ' This checks the existing ItemStatus in the database, and attempts to DELETE the existing item, or skip to the next available empty
                                Dim itemStatusResult As MyriadMedia.ReadItemStatusResult = Await .Media.ReadItemStatusAsync(startMediaId, False)
                                ' If ItemStatusResult is NOTHING then we are unlikely to be able to do much, as there's a total db issue, but just go ahead and let the import attempt to create the new item fail... the ImportFiles routine will tell the user it failed officially
                                If itemStatusResult IsNot Nothing Then
                                    If overwriteExisting Then
                                        ' In overwrite mode the existing item is deleted first. A
                                        ' failed delete returns False, which ends the whole import
                                        ' loop.
                                        Dim response As Boolean = Await .Media.DeleteItemAsync(startMediaId, Nothing, False)
                                        If Not response Then
                                            Return False
                                        End If
                                    Else
                                        ' Without overwrite, an id that is in use moves
                                        ' startMediaId on to whatever ReadFirstAvailableId returns
                                        ' for it.
                                        If .Media.ReadIdsInUse(startMediaId, startMediaId, False, True).Count > 0 Then
                                            ' But since this media ID is already in use, we can't import it here!
                                            ' There's a potential problem if we do the "skip" thing for an import from a MediaPack etc. Since we may import item 1 to MediaId 1,
                                            ' But where there are no 'gaps' in the Ids, then we'll want to potentially import item 2 to MediaId 3 for example, rather than MediaId 2....
                                            ' If there were gaps then it's easier, and we'll just use the next available empty Id....
                                            startMediaId = .Media.ReadFirstAvailableId(startMediaId, False)
                                        End If
                                    End If
                                End If
                                ' A zero id abandons the batch. Each assigned id then advances
                                ' startMediaId by one, so the next file tries the following id.
                                If startMediaId = 0 Then Return False
                                fileDetails.MediaId = startMediaId
                                startMediaId += 1
                                ' Reserve the item with MediaItemStatus Flags 'Imported' and 'Incomplete', so it doesn't get displayed to the user in the GUI or in a list view until after it's imported.
                                Await .Media.ReserveItem(fileDetails.MediaId, MediaItem.ItemStatusFlags.Incomplete Or MediaItem.ItemStatusFlags.Imported, $"Importing '{IO.Path.GetFileName(fileDetails.Filename)}'", "On " & My.Computer.Name, My.Computer.Name, False)
                            End If

                            ' Params are built once per entry, and the new progress bar goes into
                            ' ActiveTasks at once. The extension chooses transport-file parameters
                            ' for .zip and media-file parameters otherwise, with flags taken from
                            ' the engine and database settings.
                            If fileDetails.Params Is Nothing Then
                                ' The Progress item ('progress') is held on the Playout Home screen. We display progress to the user
                                ' of how many items (in each batch) have been processed (or apparently processed)
                                Dim progress As New ProgressClass With {.MultiLine = True, .MultiLineCaption = $"Importing '{IO.Path.GetFileNameWithoutExtension(fileDetails.Filename)}'...", .ShowSuccess = True}
                                ' ToLower makes the extension test case-insensitive, so .ZIP is
                                ' treated as a transport file too.
                                Select Case IO.Path.GetExtension(fileDetails.Filename).ToLower
                                    Case ".zip"
                                        Dim dbParams As New MyriadMedia.ImportTransportFileParams(MyriadMedia.ImportTransportFileParams.ImportFlags.None)
                                        If .MediaEngineSettings.NewMedia.AllowNonGlobalFormat Then dbParams.Flags = dbParams.Flags Or MyriadMedia.ImportTransportFileParams.ImportFlags.AllowNonGlobalFormat
                                        dbParams.Progress = progress
                                        dbParams.PrepareProgress(My.Application.MyriadDatabase, fileDetails.Filename)
                                        fileDetails.Params = dbParams
                                    Case Else
                                        Dim dbParams As New MyriadMedia.ImportMediaFileParams(MyriadMedia.ImportMediaFileParams.ImportFlags.CreatePeakFile)
                                        If .MediaEngineSettings.NewMedia.AllowNonGlobalFormat Then
                                            dbParams.Flags = dbParams.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.AllowNonGlobalFormat
                                        End If
                                        ' Media files always get a peak file. Auto-top adjustment
                                        ' and non-global formats are added only when the database
                                        ' and engine settings enable them.
                                        If .DatabaseSettings.Media.ImportAudioAutoTop Then
                                            dbParams.Flags = dbParams.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.AdjustTopOfAudio
                                        End If
                                        dbParams.Progress = progress
                                        dbParams.PrepareProgress(My.Application.MyriadDatabase, fileDetails.Filename)
                                        fileDetails.Params = dbParams
                                End Select
                                My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Add(progress)
                            End If
                            idx += 1
                        Loop

                        ' Show how many items are still waiting to be imported....
                        If idx < e.FilesToImport.Count Then
                            If parentProgress Is Nothing Then
                                parentProgress = New ProgressClass With {.MultiLine = True, .ShowSuccess = True}
                            End If
                            parentProgress.MultiLineCaption = $"{e.FilesToImport.Count - idx} further item(s) to import..."
                            My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Add(parentProgress)
                        End If
                        Return True
                    End Function)
                ' Stops importing when the reservation failed. Because And binds tighter than Or,
                ' it also stops when StartMediaId was positive and startMediaId is no longer a
                ' valid id.
                If Not reserved Or e.StartMediaId > 0 And Not .Media.IsMediaIdValid(startMediaId) Then Exit For

                ' Set the Sub-Progress caption for this item....
                If newParams.Params IsNot Nothing Then
                    With newParams
                        ' The caption is updated once the id is known, replacing the one set when
                        ' the progress bar was created.
                        If .Params.Progress IsNot Nothing Then .Params.Progress.MultiLineCaption = $"Importing into {.MediaId.ToInvariantString} - '{IO.Path.GetFileNameWithoutExtension(.Filename)}'..."
                    End With
                End If

                ' The extension is tested again here and matches the parameter type prepared for
                ' this entry in the batch step.
                Select Case IO.Path.GetExtension(newParams.Filename).ToLower
                    Case ".zip"
                        Dim result As MyriadMedia.ImportMediaFileResult = Await .Media.ImportTransportFileAsync(newParams.MediaId, newParams.Filename, newParams.Params, False)
                        If result.Success Then
                            newParams.Success = True
                            ' A successful import records its id as the user's most recent new
                            ' media item.
                            If My.Application.CurrentUser IsNot Nothing Then My.Application.CurrentUser.Preferences.MediaItems.MostRecentNewMediaItemId = newParams.MediaId
                        End If
                    Case Else
                        Dim result As MyriadMedia.ImportMediaFileResult = Await .Media.ImportMediaFileAsync(newParams.MediaId, newParams.Filename, newParams.Params, False)
                        If result.Success Then
                            newParams.Success = True
                            If My.Application.CurrentUser IsNot Nothing Then
                                My.Application.CurrentUser.Preferences.MediaItems.MostRecentNewMediaItemId = newParams.MediaId
                                ' Only media-file imports offer to delete the source file, and
                                ' only when the user's preference asks for it. A failed delete is
                                ' reported, but the import still counts as successful.
                                If My.Application.CurrentUser.Preferences.MediaItems.PromptDeleteAfterImport Then
                                    If MessageBox.Show($"'{IO.Path.GetFileName(newParams.Filename)}' has successfully been imported into Media ID {newParams.MediaId}.{vbCrLf}{vbCrLf}Do you want the original file to be deleted?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                                        Try
                                            DFSDelete(newParams.Filename)
                                        Catch ex As Exception
                                            ReportError("deleting the file", ex)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                End Select

                ' Remove the Progress Bar from the List
                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                     My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Remove(newParams.Params.Progress)
                                                                     newParams.Params.Progress = Nothing
                                                                 End Sub)
            Next

            ' Release any items that were reserved but not imported, and remove their progress bars....
            For counter = counter To e.FilesToImport.Count - 1
                Dim fileDetails As ImportFileDetailsClass = e.FilesToImport(counter)
                If fileDetails.MediaId > 0 Then Await .Media.ReleaseReservedItemAsync(fileDetails.MediaId, False)
                If e.FilesToImport(counter).Params IsNot Nothing AndAlso e.FilesToImport(counter).Params.Progress IsNot Nothing Then
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Remove(fileDetails.Params.Progress)
                                                                         fileDetails.Params.Progress = Nothing
                                                                     End Sub)
                End If
            Next

            ' Remove the ParentProgress....
            If parentProgress IsNot Nothing Then Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                                       My.Application.MainPlayoutWindow.ActiveTasks.CurrentActions.Remove(parentProgress)
                                                                                                       parentProgress = Nothing
                                                                                                   End Sub)
            Return True
        End With
    End Function

    ''' <summary>
    ''' Downloads a Media Pack zip into a timestamped folder under the temp path and hands it to
    ''' ImportMediaPackAsync. It returns that method's list of imported entries, or Nothing on a
    ''' failure. Three progress items are added to progress in this order: download, unpack, import.
    ''' The Finally deletes the whole folder, download included, whatever the outcome.
    ''' </summary>
    Friend Shared Async Function DownloadMediaPackAsync(ByVal startMediaId As Integer, ByVal downloadFromUrl As String, ByVal progress As ProgressClass) As Task(Of List(Of ImportFileDetailsClass))
        Const MethodName As String = "DownloadMediaPackAsync"

        ' Start first of all - check that there's 100MB of free space on the System (Temporary) Drive
        EnterMethod(MethodName)

        ' 104857600 bytes is 100 * 1024 * 1024, the 100MB named in the message.
        If Not CheckAvailableSystemDiskSpace(104857600L, True) Then
            MessageBox.Show("You need at least 100MB of available disk space to download the Media Pack!", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod(MethodName, "Not enough disk space")
            Return Nothing
        End If

        ' Create a temporary filename for the Zip file....
        Dim packFilename As String = IO.Path.Combine(IO.Path.GetTempPath, "MyriadMediaPack", DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss"))
        CreateDirectory(packFilename, False)
        Dim packZipFilename As String = IO.Path.Combine(packFilename, "MediaPack.zip")
        If CheckFileExists(packZipFilename) Then
            Try
                DFSDelete(packZipFilename)
            Catch ex As Exception
                ReportError($"deleting the existing Media Pack '{packZipFilename}'", ex)
                ExitMethod(MethodName, "Not enough disk space")
                Return Nothing
            End Try
        End If

        ' Create the ProgressItems for the Progress Tracking...
        Dim downloadProgress As ProgressItem = New ProgressItem("Downloading Media Pack")
        progress.AddAction(downloadProgress)
        Dim checkUnpackFileProgress As ProgressItem = New ProgressItem("Check/unpack Media Pack")
        progress.AddAction(checkUnpackFileProgress)
        Dim importItemsProgress As ProgressItem = New ProgressItem("Import Media Pack")
        progress.AddAction(importItemsProgress)

        ' Now do the actual download...
        _WebDownloadProgressItem = downloadProgress
        _WebClient = New Net.WebClient
        Try
            Dim uriToDownload As New Uri(downloadFromUrl)
            Await _WebClient.DownloadFileTaskAsync(uriToDownload, packZipFilename)
        Catch ex As Exception
            ReportError("downloading the Media Pack", ex)
            ExitMethod(MethodName, "Failed to download Media Pack file")
            Return Nothing
        End Try
        ' Reached only when the awaited download did not throw, so the item is marked successful
        ' even if the completed event did not fire first.
        downloadProgress.Success = ProgressItem.SuccessEnum.Success

        ' Create the Folder we'll use to 'work' first in the Unzip process...
        Dim WorkingPath As String = IO.Path.Combine(packFilename, "Working")

        ' So we start by checking if the zip file really is a Media Pack, and if not then abort!
        Try
            ' Returning from inside the Try still runs the Finally, so the folder is deleted only
            ' after the import has finished with the unpacked files. Any exception from the import
            ' becomes a Nothing result.
            Return Await ImportMediaPackAsync(packZipFilename, WorkingPath, startMediaId, checkUnpackFileProgress, importItemsProgress)
        Catch ex As Exception
            Return Nothing
        Finally
            If IO.Directory.Exists(packFilename) Then
                Try
                    ' Recursive delete comes first. If it throws, a plain Directory.Delete is
                    ' tried, which only succeeds on an empty folder, and its failure is ignored.
                    My.Computer.FileSystem.DeleteDirectory(packFilename, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex1 As Exception
                    Try
                        IO.Directory.Delete(packFilename)
                    Catch ex2 As Exception
                    End Try
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Validates a Media Pack zip, extracts its files into workingPath, then imports each item
    ''' listed in contents.csv one at a time through ImportFilesAsync. Returns the entries whose
    ''' import succeeded, or Nothing when the pack is invalid, cannot be unpacked, or its contents
    ''' file cannot be read. checkUnpackFileProgress may be Nothing; importItemsProgress must not
    ''' be.
    ''' </summary>
    Friend Shared Async Function ImportMediaPackAsync(ByVal packFilename As String, ByVal workingPath As String, ByVal startMediaId As Integer, ByVal checkUnpackFileProgress As ProgressItem, ByVal importItemsProgress As ProgressItem) As Task(Of List(Of ImportFileDetailsClass))
        Const MethodName As String = "ImportMediaPackAsync"

        Try
            ' Firstly let's check that the zip file is actually a Myriad Media Pack of some kind....
            Using zip1 As ZipArchive = ZipFile.Open(packFilename, ZipArchiveMode.Read)
                ' Counts entries that are nested .zip files or named contents.csv, and a pack
                ' needs more than one. contents.csv plus one item zip gives 2 and passes; a lone
                ' contents.csv gives 1 and is rejected.
                Dim fileCount As Integer = (From f As ZipArchiveEntry In zip1.Entries Where IO.Path.GetExtension(f.FullName).Equals(".zip", StringComparison.InvariantCultureIgnoreCase) Or IO.Path.GetFileName(f.FullName).Equals("contents.csv", StringComparison.InvariantCultureIgnoreCase) Select f).Count
                ' If this is a valid Media Pack file, AT LEAST ONE of the files would have been a ZIP file (of each individual media item)
                ' But if the START has been specified, there may only have been ONE file....
                If fileCount <= 1 Then
                    If checkUnpackFileProgress IsNot Nothing Then checkUnpackFileProgress.Success = ProgressItem.SuccessEnum.Failure
                    HelperWpf.TopMostMessageBox.Show("The Media Pack File is not valid", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ExitMethod(MethodName, "not a valid zip file")
                    Return Nothing
                End If

                ' Let's UNZIP the files onto a temporary location....
                If checkUnpackFileProgress IsNot Nothing Then checkUnpackFileProgress.Progress = 25

                ' An existing working folder is accepted; only a failure to create it stops the
                ' import.
                If Not CreateDirectory(workingPath, False) Then
                    ExitMethod(MethodName, "failed to create working folder")
                    Return Nothing
                End If

                ' And UNZIP all the files (including the contents.csv file, which lists what should be imported) now....
                Try
                    ' Entries with an empty Name are folder entries and are skipped. Files are
                    ' extracted by Name alone, so folders inside the pack are flattened and a
                    ' later file with the same name overwrites an earlier one.
                    Dim zipFilesToImport As List(Of ZipArchiveEntry) = (From f As ZipArchiveEntry In zip1.Entries Where f.Name > "").ToList
                    For n = 0 To zipFilesToImport.Count - 1
                        Dim zipFileToImport As ZipArchiveEntry = zipFilesToImport(n)
                        Dim localFilename As String = IO.Path.Combine(workingPath, zipFileToImport.Name)
                        Try
                            ZipFileExtensions.ExtractToFile(zipFileToImport, localFilename, True)
                            SetTemporaryFileAttribute(localFilename)
                        Catch ex2 As Exception
                            ' A single failed entry is reported, and extraction carries on with
                            ' the rest.
                            ReportError($"extracting '{zipFileToImport.Name}' to '{localFilename}'", ex2)
                        End Try
                        ' Unpacking fills the range from 25 to 100 percent: after entry 2 of 4, 25
                        ' + (2 / 4) * 75 = 62.5.
                        If checkUnpackFileProgress IsNot Nothing Then checkUnpackFileProgress.Progress = 25 + (((n + 1) / zipFilesToImport.Count) * 75)
                    Next
                    If checkUnpackFileProgress IsNot Nothing Then checkUnpackFileProgress.Success = ProgressItem.SuccessEnum.Success
                Catch ex1 As Exception
                    ReportErrorTopMost($"unpacking the Media Pack '{packFilename}' into the folder '{workingPath}'", ex1)
                    ' delete the folder!
                    Try
                        ' Directory.Delete without the recursive flag removes the folder only if
                        ' it is empty, and its errors are ignored.
                        IO.Directory.Delete(workingPath)
                    Catch ex As Exception
                    End Try
                    ExitMethod(MethodName, "failed to unpack Media Pack file")
                    Return Nothing
                End Try
            End Using
        Catch ex As Exception
            ' failed to read the file...
            ReportError($"checking the downloaded media pack ('{packFilename}')", ex)
            ExitMethod(MethodName, "error checking zip file")
            Return Nothing
        End Try

        ' OK - so up to this point we have a DOWNLOADED zip file, and we've UNZIPPED the contents to a temporary local FOLDER...
        Dim myStartMediaId As Integer = 0
        ' A positive startMediaId is used as given. Zero makes each item look up its own id in the
        ' loop below.
        If startMediaId > 0 Then myStartMediaId = startMediaId

        ' Each item that needs importing will get added to the list
        Try
            Dim results As New List(Of ImportFileDetailsClass)

            ' Read the CSV file, and loop through the list that it contains of Media items.
            Using reader As New IO.StreamReader(IO.Path.Combine(workingPath, "contents.csv"), System.Text.Encoding.Default)
                Using csv As New CsvReader(reader)
                    csv.Configuration.Delimiter = ","
                    ' The header row is read first so GetRecords can map each later row to a
                    ' MediaPackContentsItem by column name.
                    csv.Read()
                    csv.ReadHeader()

                    Dim contentsList As List(Of PlayoutCoreShared.MediaPackContentsItem) = csv.GetRecords(Of PlayoutCoreShared.MediaPackContentsItem).ToList
                    Dim allImportsOk As Boolean = True
                    For n = 0 To contentsList.Count - 1
                        Dim contentsItem As PlayoutCoreShared.MediaPackContentsItem = contentsList(n)
                        ' update the "importItemsProgress" ProgressItem with a caption to explain which item we're importing....
                        importItemsProgress.Caption = $"Importing from Media Pack (item {n + 1} of {contentsList.Count})"
                        ' Progress is set before each item: item 3 of 4 (n = 2) shows 100 * 2 / 4
                        ' = 50 percent. It only reaches 100 after the loop.
                        importItemsProgress.Progress = 100 * (n / contentsList.Count)
                        If startMediaId = 0 Then
                            ' We don't have a MediaId set, so we need to find the first available one that matches the ItemType (for audio) or the design (for a Design item)...
                            myStartMediaId = My.Application.MyriadDatabase.Media.FindFirstAvailableIdByItemType(contentsItem.ItemType, contentsItem.IsSweeper, False, False)
                        End If

                        ' The item must be one of the files unpacked into the working folder...
                        Dim itemFilename As String = IO.Path.Combine(workingPath, contentsItem.Filename)
                        ' A Filename from contents.csv that resolves outside workingPath, through
                        ' ".." segments or an absolute path, is skipped and marks the import as
                        ' not fully successful.
                        If Not IsPathInsideFolder(workingPath, itemFilename) Then
                            allImportsOk = False
                            Continue For
                        End If

                        ' Initialise a new ImportFilesEventArgs with this ONE file...
                        Dim FilesToImport = New IViewTileEditable.ImportFilesEventArgs
                        ' A fresh event object holds just this item, so each item is imported
                        ' separately with its own id.
                        FilesToImport.FilesToImport.Add(New ImportFileDetailsClass() With {.MediaId = myStartMediaId, .Filename = itemFilename})

                        ' Now call the individual item importer....
                        If Await ImportFilesAsync(FilesToImport, False) Then
                            results.AddRange(FilesToImport.FilesToImport)
                        Else
                            allImportsOk = False
                        End If
                    Next
                    ' Partial failure leaves the import item at None rather than Failure, so the
                    ' step is shown as unfinished rather than failed.
                    importItemsProgress.Success = If(allImportsOk, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.None)
                    importItemsProgress.Progress = 100
                End Using
            End Using
            Return results
        Catch ex As Exception
            ReportError("installing items from the Media Pack because of a problem with the Contents file", ex)
            Return Nothing
        Finally
            ExitMethod(MethodName)
        End Try

    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and checks that path lies under folder, ignoring case.
    ''' The trailing separator stops a sibling folder with the same prefix from matching. With
    ''' folder C:\Work, C:\Work2\a.wav fails because it does not start with C:\Work\. An empty
    ''' folder means the current directory, and any path error returns False.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal folder As String, ByVal path As String) As Boolean
        Try
            Dim baseFull As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            If Not baseFull.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then baseFull &= IO.Path.DirectorySeparatorChar
            Dim fullPath As String = IO.Path.GetFullPath(path)
            Return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the engine's play logs to the database, adding location, login, hardware line state,
    ''' station and on-air mode to each. Each log is written separately and a failed write is
    ''' ignored, so the remaining logs are still written. As an Async Sub it returns to its caller
    ''' at the first Await.
    ''' </summary>
    Friend Shared Async Sub WritePlayLogsToDatabaseAsync(engine As MediaEngine)

        If My.Application?.MyriadDatabase Is Nothing OrElse engine Is Nothing Then Exit Sub
        Dim items As List(Of PlayLogItem) = engine.GetPlayLogs(True)
        If items Is Nothing OrElse items.Count = 0 Then Exit Sub

        ' Bug 2059 we should include information on the Hardware, namely which hardware devices weren't pressed in
        ' GET THE HARDWARE STATE HERE AND SEND IT THROUGH....
        Dim hardwareState As String = String.Join(",", My.Application.HardwareManager.LineAssignments.Where(Function(l) Not l.State = 0).Select(Function(l) l.Address.ToString & "-" & l.State).ToList)

        For Each log In items
            With log
                ' Logs with no positive played time are not written.
                If .PlayedDuration <= TimeSpan.Zero Then Continue For
                .PlayedLocationId = My.Application.SharedSettings.LocationId
                If My.Application.CurrentUser IsNot Nothing Then .MyriadLoginName = CType(My.Application.CurrentUser, Contact).LoginName
                .HardwareState = hardwareState
                ' The engine's StationId is used when it is not negative, otherwise the first
                ' active station's. With neither, the log keeps its own StationId for the lookup
                ' below.
                If engine.StationId >= 0 Then
                    .StationId = engine.StationId
                ElseIf My.Application.ActiveStations.Values.FirstOrDefault IsNot Nothing Then
                    .StationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
                End If
                Dim station As ActiveStationInfo = Nothing
                ' A station not found among the active stations is stored as -1 and gets no on-air
                ' flags.
                If My.Application.ActiveStations.TryGetValue(.StationId, station) Then
                    ' The Controller flag is ORed into the log's existing flags, so flags the
                    ' engine already set are kept.
                    If station?.OnAir?.IsController = True Then .OnAirMode = .OnAirMode Or PlayLogItem.OnAirModeFlags.Controller
                    If Not station?.Network Is Nothing AndAlso station.Network.IsConnected Then
                        Select Case station.Network.NetworkType
                            ' A connected client/server network, of either type, marks the log
                            ' Controller, Client and Server together.
                            Case MyriadNetConnectionBase.NetworkTypeEnum.ClientServer, MyriadNetConnectionBase.NetworkTypeEnum.SharkClientServer
                                .OnAirMode = .OnAirMode Or PlayLogItem.OnAirModeFlags.Controller Or PlayLogItem.OnAirModeFlags.Client Or PlayLogItem.OnAirModeFlags.Server
                        End Select
                    End If
                Else
                    .StationId = -1
                End If
                ' Just log it (NOT user feedback)
                Try
                    ' CmdLineSilent is passed through so a silent command-line run gives no user
                    ' feedback on play-log errors.
                    Await My.Application?.MyriadDatabase?.PlayLog?.AddPlayLogAsync(log, My.Application.CmdLineSilent)
                Catch ex As Exception
                End Try
            End With
        Next

    End Sub

#End Region


End Class

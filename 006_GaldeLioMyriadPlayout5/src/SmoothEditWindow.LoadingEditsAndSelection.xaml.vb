Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.Multimedia5
Imports DevComponents.WpfRibbon
Imports Microsoft.Win32
Imports Prism.Commands

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

#Region "Loading and Closing"

    ''' <summary>
    ''' The _IsLoaded flag limits command, player and editor creation to the first Loaded event
    ''' after construction or after an Unloaded teardown, which clears the flag. LoadSettings and
    ''' the CanExecute refresh at the end run on every Loaded, so device numbers and user
    ''' preferences are read again each time the window is shown.
    ''' </summary>
    Private Sub SmoothEditWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not _IsLoaded Then
            ' Commands that take a value-type parameter use nullable types (Enum?) because Prism's
            ' DelegateCommand(Of T) rejects a non-nullable value type as T.
            AudioEditorActionCommand = New DelegateCommand(Of SmoothEditAudioEditorActionEnum?)(AddressOf ProcessAudioEditorAction, AddressOf CanExecuteAudioEditorAction)
            AddLoopCommand = New DelegateCommand(AddressOf AddNewLoop, AddressOf CanAddLoop)
            RemoveLoopCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf RemoveLoop)
            PlayLoopCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf PlayLoop)
            ZoomLoopCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf ZoomLoop)
            NudgeLoopStartLeftCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopStartLeft, AddressOf CanNudgeLoopStartLeft)
            NudgeLoopStartRightCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopStartRight, AddressOf CanNudgeLoopStartRight)
            NudgeLoopEndLeftCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopEndLeft, AddressOf CanNudgeLoopEndLeft)
            NudgeLoopEndRightCommand = New DelegateCommand(Of MediaLoopTiming)(AddressOf NudgeLoopEndRight, AddressOf CanNudgeLoopEndRight)
            FindExtroCommand = New DelegateCommand(AddressOf FindExtro, AddressOf CanFindExtro)
            ExternalEditorCommand = New DelegateCommand(AddressOf ExternalEdit)
            CopyTitleToDisplayAsCommand = New DelegateCommand(AddressOf CopyTitleToDisplayAs)
            CopyArtistToDisplayByCommand = New DelegateCommand(AddressOf CopyArtistToDisplayBy)
            CopyTitleToCopyrightTitleCommand = New DelegateCommand(AddressOf CopyTitleToCopyrightTitle)
            CopyArtistToPerformerCommand = New DelegateCommand(AddressOf CopyArtistToPerformer)
            SearchForISRCCommand = New DelegateCommand(AddressOf SearchForISRC, AddressOf CanSearchForISRC)
            DisplayWaveformCommand = New DelegateCommand(Of EditMediaTypeEnum?)(AddressOf DisplayWaveform)
            ImportImageCommand = New DelegateCommand(AddressOf ImportImage)
            RemoveImageCommand = New DelegateCommand(Of MediaImage)(AddressOf RemoveImage, AddressOf CanRemoveImage)
            SearchForImagesCommand = New DelegateCommand(AddressOf SearchForImages)
            AddNoteCommand = New DelegateCommand(Of NoteType.NotesTypeEnum?)(AddressOf AddNote)
            RemoveNoteCommand = New DelegateCommand(Of MediaNote)(AddressOf RemoveNote)
            _SelectContentTypeCommand = New DelegateCommand(Of MediaItem.ContentTypesEnum?)(AddressOf ExecuteSelectContentType, AddressOf CanExecuteSelectContentType)
            _RemoveMediaListItemCommand = New DelegateCommand(Of MediaItemViewModel)(AddressOf RemoveMediaListItem)
            _AddMediaListItemCommand = New DelegateCommand(AddressOf AddMediaListItem)
            _OpenFullEditCommand = New DelegateCommand(AddressOf ExecuteOpenFullEdit, AddressOf CanExecuteOpenFullEdit)
            ScanWaveformCommand = New DelegateCommand(AddressOf ScanWaveform, AddressOf CanScanWaveform)
            ZoomCommand = New DelegateCommand(Of SmoothEditZoomModeEnum?)(AddressOf ZoomExecute, AddressOf CanZoom)
            SaveCloseCommand = New DelegateCommand(AddressOf SaveAndClose)
            SaveMediaItemCommand = New DelegateCommand(Sub() SaveMediaItem(), AddressOf CanSaveMediaItem)
            DeleteMediaItemCommand = New DelegateCommand(AddressOf DeleteMediaItem, AddressOf CanDeleteMediaItem)
            PlayPauseCommand = New DelegateCommand(AddressOf PlayPauseToggle, AddressOf CanPlayPauseSeek)
            PlayHookCommand = New DelegateCommand(AddressOf PlayHook, AddressOf CanPlayHook)
            PlayIntroCommand = New DelegateCommand(AddressOf PlayIntro, AddressOf CanPlayIntro)
            PlayEndingCommand = New DelegateCommand(AddressOf PlayEnding, AddressOf CanPlayPauseSeek)
            SeekStartCommand = New DelegateCommand(AddressOf SeekStart, AddressOf CanPlayPauseSeek)
            SeekEndCommand = New DelegateCommand(AddressOf SeekEnd, AddressOf CanPlayPauseSeek)
            StopPlaybackCommand = New DelegateCommand(AddressOf StopPlayback, AddressOf CanStopPlayback)
            PlayStopCommand = New DelegateCommand(AddressOf PlayStopToggle, AddressOf CanPlayPauseSeek)
            SeekForwardCommand = New DelegateCommand(Sub() SeekForward(), AddressOf CanPlayPauseSeek)
            SeekBackwardCommand = New DelegateCommand(Sub() SeekBackward(), AddressOf CanPlayPauseSeek)
            RecordActionCommand = New DelegateCommand(AddressOf RecordAction, AddressOf CanRecord)
            AddArtistCommand = New DelegateCommand(AddressOf AddArtist)
            RemoveArtistCommand = New DelegateCommand(Of ArtistInfo)(AddressOf RemoveArtist)
            ' Next and previous share one move method and one can-move check; the lambdas fix the
            ' offset at +1 or -1, so the bounds rule lives only in CanMoveRelatedMediaItem.
            _NextMediaItemCommand = New DelegateCommand(Sub() MoveRelatedMediaItem(1), Function() CanMoveRelatedMediaItem(1))
            _PreviousMediaItemCommand = New DelegateCommand(Sub() MoveRelatedMediaItem(-1), Function() CanMoveRelatedMediaItem(-1))

            ' The preview player is created for this window and disposed in Unloaded. The pad
            ' player, database and user are taken from the application and are not disposed here.
            Progress = New ProgressClass
            _Player = My.Application.MediaEngine.CreatePreviewPlayer()
            _PadMediaListPlayer = My.Application.PadMediaListPlayer
            MyriadDatabase = My.Application.MyriadDatabase
            CurrentUser = My.Application.CurrentUser
            ' The presets are read once, on first load, into an observable collection. Saving a
            ' preset later adds to and removes from this same collection instead of reading the
            ' database again.
            HourRestrictionsPresets = New ObservableCollection(Of PresetItem)(Presets.ReadPresets(MyriadDatabase, Presets.PresetTypeEnum.HourRestrictionsPreset, False))

            ' The ActiveX audio editor is wrapped in a WindowsFormsHost so that it can sit in the
            ' WPF grid. Its marker mouse events are switched off before it is hosted.
            _EditorHost = New System.Windows.Forms.Integration.WindowsFormsHost
            _AxEditor = New PSQAudioEditorAx()
            _AxEditor.Editor.MarkerMouseEventEnabled = False
            _EditorHost.Child = _AxEditor
            EditorHostGrid.Children.Add(_EditorHost)
            ' The bindings read the commands before they were made here: they read them again.
            NotifyPropertyChanged(String.Empty)
        End If
        ' This must run after the editor exists, because LoadSettings returns False without doing
        ' anything while _AxEditor is Nothing.
        LoadSettings()
        ' This refreshes every command's enabled state at once, so buttons reflect the newly
        ' loaded settings and the _IsLoaded state.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        _IsLoaded = True
    End Sub

    ''' <summary>
    ''' While _InhibitUnloading is set, Unloaded leaves the player and editor alive. Otherwise the
    ''' player is disposed and the editor is closed before its host is disposed. All three
    ''' references are then cleared and _IsLoaded is reset, so the next Loaded builds fresh ones.
    ''' </summary>
    Private Sub SmoothEditWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If _InhibitUnloading Then Exit Sub
        _Player?.Dispose()
        _Player = Nothing
        If _AxEditor IsNot Nothing Then _AxEditor.Editor.Close()
        _EditorHost?.Dispose()
        _EditorHost = Nothing
        _AxEditor = Nothing
        _IsLoaded = False
    End Sub

    ''' <summary>
    ''' CancelHide runs first: if edits remain after it, the close is cancelled. Otherwise a
    ''' CloseDelegate, when set, can turn the close into a hide. Playback is then stopped and the
    ''' window object survives for reuse. With no delegate the close goes ahead.
    ''' </summary>
    Private Sub SmoothEditWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If CancelHide() Then
            e.Cancel = True
            Exit Sub
        End If
        If _CloseDelegate IsNot Nothing Then
            Dim args As New CloseDelegateArgs
            _CloseDelegate(Me, args)
            If args.HideWindow Then
                e.Cancel = True
                StopPlayback()
                Hide()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Where the window's close is sent; the handler can turn it into a hide (CloseDelegateArgs.HideWindow).
    ''' </summary>
    Public Property CloseDelegate As HandleCloseDelegate
        Get
            Return _CloseDelegate
        End Get
        Set(value As HandleCloseDelegate)
            _CloseDelegate = value
        End Set
    End Property

    ''' <summary>
    ''' Offers to save unsaved edits; True when the user cancelled (the window must stay).
    ''' </summary>
    Public Function CancelHide() As Boolean
        ' The result is read after ClearDetails runs, so it reflects whatever that call leaves in
        ' _IsEdited. With no item loaded, an edited flag alone keeps the window open.
        If _IsEdited AndAlso _MediaItem IsNot Nothing Then ClearDetails(DetailsFlagsEnum.None)
        Return _IsEdited
    End Function

    ''' <summary>
    ''' Closes the window; with prompt False the edits are dropped unasked.
    ''' </summary>
    Public Sub CloseMe(prompt As Boolean)
        ' Clearing the edits first makes CancelHide return False in the Closing handler, so a
        ' close without a prompt is never held back by unsaved changes.
        If Not prompt Then ClearEdits()
        Close()
    End Sub

    Public Function LoadSettings() As Boolean
        ' The editor's device numbers are one higher than the stored settings. An EditAudio value
        ' of 1000 or more is first reduced by (value - 1000) \ 100 with integer division. For
        ' example, 1250 gives 2 and the editor gets 3, while 4 simply becomes 5.
        If _AxEditor Is Nothing Then Return False
        _MediaDevices = My.Application.MediaEngine.Settings.MediaDevices
        With _AxEditor.Editor
            .DeviceInput.Num = _MediaDevices.RecordAudio + 1
            Dim outputDevice As Integer = _MediaDevices.EditAudio
            If outputDevice >= 1000 Then outputDevice = (outputDevice - 1000) \ 100
            .DeviceOutput.Num = outputDevice + 1
        End With
        ' Without a current user, ShowDescriptions and ShowTimings keep whatever values they
        ' already hold.
        If _CurrentUser IsNot Nothing Then
            ShowDescriptions = _CurrentUser.Preferences.SmoothEdit.ShowDescriptions
            ShowTimings = _CurrentUser.Preferences.SmoothEdit.ShowTimings
        End If
        Return True
    End Function

#End Region

#Region "Edits"

    Public Property IsEdited As Boolean
        Get
            Return _IsEdited
        End Get
        Private Set(value As Boolean)
            ' Everything runs only on a real change. The save commands' CanExecute refresh is
            ' queued on the application dispatcher instead of raised inline, so it happens after
            ' the current handler returns. The caption update follows the property notification.
            If Not _IsEdited.Equals(value) Then
                _IsEdited = value
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               SaveMediaItemCommand?.RaiseCanExecuteChanged()
                                                               SaveCloseCommand?.RaiseCanExecuteChanged()
                                                           End Sub)
                NotifyPropertyChanged()
                UpdateCaption()
            End If
        End Set
    End Property

    Public ReadOnly Property IsAudioEdited As Boolean
        Get
            Return _IsAudioEdited
        End Get
    End Property

    Public Sub SetTextEdited()
        IsEdited = True
    End Sub

    ''' <summary>
    ''' An audio edit always implies a general edit, but a text edit never sets the audio flag.
    ''' ClearEdits resets both. IsAudioEdited is notified even when its value is unchanged.
    ''' </summary>
    Public Sub SetAudioEdited()
        _IsAudioEdited = True
        NotifyPropertyChanged("IsAudioEdited")
        IsEdited = True
    End Sub

    Public Sub ClearEdits()
        _IsAudioEdited = False
        NotifyPropertyChanged("IsAudioEdited")
        IsEdited = False
    End Sub

#End Region

#Region "Position and Selection"

    Public ReadOnly Property HasMediaSelection As Boolean
        Get
            Return _HasMediaSelection
        End Get
    End Property

    Public ReadOnly Property SelectedStartTime As TimeSpan
        Get
            Return _SelectedStartTime
        End Get
    End Property

    Public ReadOnly Property SelectedLength As TimeSpan
        Get
            Return _SelectedLength
        End Get
    End Property

    ''' <summary>
    ''' This has no backing field of its own. It is derived from start plus length, which is why
    ''' SetSelectionProperties notifies it by name together with the stored values.
    ''' </summary>
    Public ReadOnly Property SelectedEndTime As TimeSpan
        Get
            Return _SelectedStartTime + _SelectedLength
        End Get
    End Property

    Public Property CurrentPosition As TimeSpan
        Get
            Return _CurrentPosition
        End Get
        Set(value As TimeSpan)
            If Not _CurrentPosition.Equals(value) Then
                _CurrentPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property CurrentPositionSection As MediaPlayerState.CurrentSectionEnum
        Get
            Return _CurrentPositionSection
        End Get
        Set(value As MediaPlayerState.CurrentSectionEnum)
            If Not _CurrentPositionSection.Equals(value) Then
                _CurrentPositionSection = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property PeakFile As PeakFile
        Get
            Return _PeakFile
        End Get
        Private Set(value As PeakFile)
            ' Unlike the other setters here, this notifies on every assignment, even when the same
            ' PeakFile is set again.
            _PeakFile = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Selects start..start+length in the audio editor (when one is open) and in the window's properties.
    ''' </summary>
    Private Sub SetSelection(start As TimeSpan, length As TimeSpan)
        ' The editor's selection is only written in Psq mode. In other modes only the window's
        ' properties change. For example, start 2 s with length 3 s converts the 2 s and 5 s
        ' points to sample positions.
        If _OpenEditorMode = EditMediaTypeEnum.Psq AndAlso _AxEditor IsNot Nothing Then
            With _AxEditor.Editor.Position
                .StartSelect = _AxEditor.GetSamplesFromTime(start)
                .EndSelect = _AxEditor.GetSamplesFromTime(start + length)
            End With
        End If
        SetSelectionProperties(start, length)
    End Sub

    ''' <summary>
    ''' A zero or negative length counts as no selection. All four names are notified together
    ''' because SelectedEndTime and HasMediaSelection are derived. AddLoopCommand is re-evaluated
    ''' after each selection change.
    ''' </summary>
    Private Sub SetSelectionProperties(start As TimeSpan, length As TimeSpan)
        _SelectedStartTime = start
        _SelectedLength = length
        _HasMediaSelection = length > TimeSpan.Zero
        For Each p In {"SelectedStartTime", "SelectedEndTime", "SelectedLength", "HasMediaSelection"}
            NotifyPropertyChanged(p)
        Next
        AddLoopCommand?.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Reads the audio editor's selection back into the window's selection properties.
    ''' </summary>
    Private Sub WaveHighlightChanged()
        ' This is the reverse of SetSelection. The sample positions are converted back to times,
        ' and the length comes from EndSelect minus StartSelect before conversion.
        If _AxEditor Is Nothing Then Exit Sub
        With _AxEditor.Editor.Position
            SetSelectionProperties(_AxEditor.GetTimeFromSamples(.StartSelect), _AxEditor.GetTimeFromSamples(.EndSelect - .StartSelect))
        End With
    End Sub

#End Region

#Region "Audio Editor Actions"

    Private Sub AudioSelectAll()
        _AxEditor.SelectAll()
        WaveHighlightChanged()
    End Sub

    ''' <summary>
    ''' Every audio-changing action goes through here. The action runs first, then the item is
    ''' marked audio-edited and the selection is read back, because the edit can move or resize it.
    ''' If the action throws, neither follow-up step runs.
    ''' </summary>
    Private Sub AudioEdit(action As Action)
        action()
        SetAudioEdited()
        WaveHighlightChanged()
    End Sub

    Private Sub AudioUndo()
        AudioEdit(AddressOf _AxEditor.Editor.Undo)
    End Sub

    Private Sub AudioRedo()
        AudioEdit(AddressOf _AxEditor.Editor.Redo)
    End Sub

    ''' <summary>
    ''' Copying leaves the audio unchanged, so unlike the other actions it does not go through
    ''' AudioEdit and marks nothing as edited.
    ''' </summary>
    Private Sub AudioCopy()
        _AxEditor.Editor.CopyToClipboard()
    End Sub

    ''' <summary>
    ''' Cut is a copy followed by the normal delete, so only the delete step marks the audio as
    ''' edited.
    ''' </summary>
    Private Sub AudioCut()
        _AxEditor.Editor.CopyToClipboard()
        AudioDeleteSelection()
    End Sub

    Private Sub AudioPaste()
        AudioEdit(AddressOf _AxEditor.Editor.PasteFromClipboard)
    End Sub

    Private Sub AudioDeleteSelection()
        AudioEdit(AddressOf _AxEditor.Editor.DeleteSelect)
    End Sub

    ''' <summary>
    ''' Mixes a chosen audio file, at equal levels, into the audio from the cursor.
    ''' </summary>
    Private Sub AudioMixPaste()
        Dim dialog As New OpenFileDialog With {.Filter = "Audio Files|*.wav;*.mp3;*.mp2;*.ogg|All Files|*.*"}
        ' ShowDialog returns a nullable Boolean, so "<> True" treats both a cancelled dialog and
        ' Nothing as cancel.
        If dialog.ShowDialog(Me) <> True Then Exit Sub
        AudioEdit(Sub() _AxEditor.Editor.MixFromFile(50, dialog.FileName, 50))
    End Sub

    ''' <summary>
    ''' Keeps only the selected audio: deletes what follows, then what precedes the selection.
    ''' </summary>
    Private Sub AudioTrimToSelection()
        ' The selection bounds are captured before anything changes. The tail is deleted before
        ' the head, so the captured start position is still valid for the second delete. For
        ' example, with 1000 samples and a selection of 200 to 500, deleting 500 to 1000 leaves
        ' 500 samples. Deleting 0 to 200 then leaves the 300 selected ones.
        If Not _HasMediaSelection Then Exit Sub
        With _AxEditor.Editor.Position
            Dim first As Integer = .StartSelect, last As Integer = .EndSelect
            .StartSelect = last : .EndSelect = .TotalSamples
            _AxEditor.Editor.DeleteSelect()
            .StartSelect = 0 : .EndSelect = first
            _AxEditor.Editor.DeleteSelect()
        End With
        ' After trimming, all remaining audio is selected and read back, so the selection
        ' properties cover the whole kept section.
        _AxEditor.SelectAll()
        SetAudioEdited()
        WaveHighlightChanged()
    End Sub

    ''' <summary>
    ''' Inserts the pad's items' audio before the selection, or after it.
    ''' </summary>
    Private Async Function AudioInsertPadAsync(after As Boolean) As Task
        ' The pad list is copied with ToList before the awaits, so the loop does not enumerate the
        ' live list. Each file is inserted on the dispatcher and awaited before the next, in list
        ' order. The in-progress flag is reset in Finally even when an insert throws.
        If _PadMediaListPlayer?.MediaList Is Nothing Then Exit Function
        _PadInsertInsertInProgress = True
        Try
            For Each padItem As MediaItem In _PadMediaListPlayer.MediaList.Items.ToList
                Await Dispatcher.InvokeAsync(Sub() AudioInsertFile(after, padItem.MediaLocation))
            Next
        Finally
            _PadInsertInsertInProgress = False
        End Try
    End Function

    ''' <summary>
    ''' Saves the selected audio to fileName (asked for when empty); False when cancelled or failed.
    ''' </summary>
    Private Function ExportSectionToAudioFile(fileName As String) As Boolean
        ' In VB an "=" comparison with "" is also true for Nothing, so both an empty and a missing
        ' name open the save dialog.
        If fileName = "" Then
            Dim dialog As New SaveFileDialog With {.Filter = "Wave Files|*.wav", .DefaultExt = "wav"}
            If dialog.ShowDialog(Me) <> True Then Return False
            fileName = dialog.FileName
        End If
        Try
            ' Success is judged by the file existing after the save. Any exception is shown to the
            ' user and reported as False.
            _AxEditor.Editor.Save(fileName, True)
            Return File.Exists(fileName)
        Catch ex As Exception
            MessageBox.Show("The section could not be exported: " & ex.Message, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function

    Private Sub ExportSectionToMediaItem()
        ExportSectionToPad()
    End Sub

    ''' <summary>
    ''' Opens the current item's audio in the full audio editor, as the Quick Recorder opens a file: a
    ''' new document in the item's format with the file pasted in. The preview player is closed, the
    ''' editor plays from now on. An editor already open keeps its edits. False when the file can't be
    ''' read.
    ''' </summary>
    Private Function FEOK() As Boolean
        ' The method returns True at once when the full editor is already open, so existing edits
        ' are not replaced. The If with two arguments falls back to the database's new-audio
        ' format when the item has none. The preview player is closed unless it is idle.
        If _OpenEditorMode = EditMediaTypeEnum.FullEdit Then Return True
        Dim format As AudioFormat = If(_MediaItem.AudioFormat, _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat)
        If _Player IsNot Nothing AndAlso _Player.State.Status <> MediaPlayerState.StatusEnum.Idle Then _Player.Close()
        OpenEditorMode = EditMediaTypeEnum.FullEdit
        Try
            With _AxEditor.Editor
                .[New](format.SampleRate, format.Channels)
                ' An item with no length opens as a blank document in the chosen format, because
                ' nothing is pasted.
                If _MediaItem.TotalLength > TimeSpan.Zero Then .PasteFromFile(_MediaItem.MediaLocation)
                .ZoomFull()
            End With
        Catch ex As Exception
            ___BRDebug.ReportError($"opening '{_MediaItem.MediaLocation}' in the audio editor", ex, True)
            Return False
        End Try
        ' Markers, caption and buttons are refreshed only when the audio opened; the failure path
        ' returns before reaching this.
        UpdateMarkers()
        UpdateCaption()
        UpdateButtons()
        Return True
    End Function

#End Region

#Region "Items, Notes and Custom Fields"

    Public ReadOnly Property NextMediaItemCommand As DelegateCommand
        Get
            Return _NextMediaItemCommand
        End Get
    End Property

    Public ReadOnly Property PreviousMediaItemCommand As DelegateCommand
        Get
            Return _PreviousMediaItemCommand
        End Get
    End Property

    ''' <summary>
    ''' This returns False when there is no related list or the target index falls outside it. For
    ''' example, index 0 with offset -1 gives -1, and index 4 with offset +1 in a list of 5 gives 5.
    ''' </summary>
    Private Function CanMoveRelatedMediaItem(offset As Integer) As Boolean
        If _RelatedMediaItemsViewModel Is Nothing Then Return False
        Dim index As Integer = _RelatedMediaItemsViewModel.SelectedIndex + offset
        Return index >= 0 AndAlso index < _RelatedMediaItemsViewModel.Count
    End Function

    ''' <summary>
    ''' Opens the related item before (-1) or after (+1) the selected one, in the same editor mode.
    ''' </summary>
    Private Sub MoveRelatedMediaItem(offset As Integer)
        If Not CanMoveRelatedMediaItem(offset) Then Exit Sub
        Dim index As Integer = _RelatedMediaItemsViewModel.SelectedIndex + offset
        ' The related item is opened by its MediaId in the editor mode that is currently open.
        OpenMedia(_RelatedMediaItemsViewModel(index).MediaItem.MediaId, _OpenEditorMode, False)
    End Sub

    Private Async Sub DeleteMediaItemAsync()
        If _MediaItem Is Nothing Then Exit Sub
        ' Only an explicit Yes deletes the item. When the database delete reports failure, the
        ' window stays open with its edits.
        If MessageBox.Show($"Do you want to delete the Media item {_MediaItem.MediaId}?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
        If Await _MyriadDatabase.Media.DeleteItemAsync(_MediaItem.MediaId, Nothing, False) Then
            ' Edits are cleared before the close so that the Closing handler's CancelHide cannot
            ' hold the window open over an item that no longer exists.
            ClearEdits()
            CloseMe(False)
        End If
    End Sub

    Private Sub SetTemporaryFileAttribute(path As String)
        ' The Temporary flag is ORed into the existing attributes, so other attributes are kept. A
        ' missing file is skipped.
        If File.Exists(path) Then File.SetAttributes(path, File.GetAttributes(path) Or FileAttributes.Temporary)
    End Sub

    ''' <summary>
    ''' A files override panel: ReadCheckboxes writes its checkboxes (the files ordering) to their bindings' sources.
    ''' </summary>
    Public Class FilesOverridePanel
        Inherits StackPanel
        Public Sub ReadCheckboxes()
            ' Only direct children are scanned. The "?." skips checkboxes whose IsChecked has no
            ' binding, and each binding then pushes its current value to its source.
            For Each box In Children.OfType(Of Controls.CheckBox)()
                box.GetBindingExpression(Controls.CheckBox.IsCheckedProperty)?.UpdateSource()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The window's files override panel, when it has one.
    ''' </summary>
    Private _FilesOverride As FilesOverridePanel

    Private Async Sub FillNoteTypesFromDatabase()
        ' The note types are read on a pool thread. The collection is built after the Await, back
        ' on the calling context.
        NoteTypes = New ObservableCollection(Of NoteType)(Await Task.Run(AddressOf _MyriadDatabase.DatabaseSettings.ReadNoteTypes))
    End Sub

    Public Property CustomFieldsDisplay As TrulyObservableCollection(Of SmoothEditCustomFieldClass)
        Get
            Return _CustomFieldsDisplay
        End Get
        Set(value As TrulyObservableCollection(Of SmoothEditCustomFieldClass))
            _CustomFieldsDisplay = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' One display row per custom field the database defines, holding the item's value.
    ''' </summary>
    Private Sub PopulateCustomFields()
        ' With no item or no database the display list is Nothing, not empty.
        If _MediaItem Is Nothing OrElse _MyriadDatabase Is Nothing Then
            CustomFieldsDisplay = Nothing
            Exit Sub
        End If
        ' Rows follow the custom-field key order, and a field the item has no value for shows "".
        ' Filling a new collection does not mark the item edited, because the rows are added in
        ' the constructor before this handler is attached.
        CustomFieldsDisplay = New TrulyObservableCollection(Of SmoothEditCustomFieldClass)(
            From f In _MyriadDatabase.DatabaseSettings.ReadCustomFields() Order By f.Key
            Select New SmoothEditCustomFieldClass With {.FieldId = f.Key, .Caption = f.Value, .Value = If(_MediaItem.CustomFields.ContainsKey(f.Key), _MediaItem.CustomFields(f.Key), "")})
    End Sub

    ''' <summary>
    ''' Each change copies every row's value back into the item, not only the changed one, and then
    ''' marks the item edited.
    ''' </summary>
    Private Sub _CustomFieldsDisplay_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _CustomFieldsDisplay.CollectionChanged
        If _MediaItem Is Nothing Then Exit Sub
        For Each f In _CustomFieldsDisplay
            _MediaItem.CustomFields(f.FieldId) = f.Value
        Next
        IsEdited = True
    End Sub

    Private Async Sub CopyrightTitleComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CopyrightTitleComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        ' The combo's Tag holds the title whose entries were last loaded, so reopening with the
        ' same title skips the read. A Nothing title never matches, so it reloads every time. Tag
        ' is set only after the await finishes.
        If _MediaItem.Copyright.CopyrightTitle IsNot Nothing AndAlso _MediaItem.Copyright.CopyrightTitle.Equals(CopyrightTitleComboBox.Tag) Then Exit Sub
        AvailableCopyrightTitles = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("CopyrightTitle", _MediaItem.Copyright.CopyrightTitle)
        CopyrightTitleComboBox.Tag = _MediaItem.Copyright.CopyrightTitle
    End Sub

    ''' <summary>
    ''' Exited comes on a pool thread (or is called with Nothing): the item is reopened on the UI thread.
    ''' </summary>
    Private Sub _ExternalEditorProcess_Exited(sender As Object, e As EventArgs) Handles _ExternalEditorProcess.Exited
        ' ExternalEditorActive is cleared first. The item is then reopened in the mode it had
        ' before the external edit so the changed audio is picked up, and its waveform is
        ' rescanned when peak files are enabled.
        Dispatcher.BeginInvoke(Sub()
                                   ExternalEditorActive = False
                                   If _MediaItem Is Nothing Then Exit Sub
                                   OpenMedia(_MediaItem.MediaId, _WasOpenBeforeExternalEdit, False)
                                   If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then ScanWaveformAsync(True)
                               End Sub)
    End Sub

    ''' <summary>
    ''' CallerMemberName fills in the calling method's name. The info text follows ": " only when it
    ''' is non-empty, so a call from FEOK with "x" logs "FEOK: x" and one without info logs just
    ''' "FEOK".
    ''' </summary>
    Private Sub DebugInfo(Optional info As String = "", <Runtime.CompilerServices.CallerMemberName> Optional caller As String = "")
        ___BRDebug.Append(caller & If(info = "", "", ": " & info), DebugMode.Normal, DebugIndent.None)
    End Sub

#End Region

End Class

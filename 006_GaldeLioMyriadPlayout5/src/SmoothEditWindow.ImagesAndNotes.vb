' Handles loading, clearing and displaying the media item in the smooth editor, plus the commands
' for its images and notes. ClearDetails resets the window to an empty item, first offering to
' save any unsaved edits. DisplayDetails picks the editor mode and focus, then calls
' DisplayWaveform to open either the full editor or the waveform preview. Image import and removal
' write straight to the database and to the image files on disk. Note edits go into both the
' item's own Notes list and the bound Notes collection, and any change to the bound collection
' marks the window as edited.
Option Explicit On
Option Infer On
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WpfRibbon.Editors
Imports Prism.Commands
Imports MediaItemScheduling = GaldeLio.MyriadMediaEngineCore5.MediaItemScheduling

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Resets the window to a blank MediaItem. If the current item is edited and NoPrompt is not in
    ''' flags, the user is asked to save first. Choosing Cancel, or a failed save, leaves everything
    ''' untouched and returns early. With NoPrompt set, unsaved changes are discarded without
    ''' asking.
    ''' </summary>
    Public Sub ClearDetails(ByVal flags As DetailsFlagsEnum)
        ___BRDebug.EnterMethod()

        If _IsEdited Then
            Dim message As String = "Do you want to save the changes you made to the Media item " & _MediaItem.MediaId & "?"

            ' Flags are tested bitwise, so callers can combine values such as NoPrompt,
            ' CoverEditor and New in one argument.
            If (flags And DetailsFlagsEnum.NoPrompt) = 0 Then
                Select Case MessageBox.Show(message, ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case MessageBoxResult.No
                        ' throw changes away and just continue

                    Case MessageBoxResult.Yes
                        If Not SaveMediaItem() Then
                            ___BRDebug.ExitMethod("failed to save")

                            Exit Sub
                        End If

                    Case MessageBoxResult.Cancel
                        ___BRDebug.ExitMethod("User cancelled save changes dialog")

                        Exit Sub     ' we cancelled
                End Select
            End If
        End If

        ' From here on the old item is discarded, so every path that should keep the item must
        ' exit above this point.
        SelectedTimingEditor = Nothing

        ' Marker updates are held off while the item, scheduling and waveform are swapped out, and
        ' are allowed again once the reset is done.
        InhibitUpdatingMarkers = True
        MediaItem = New MediaItem
        MediaItemScheduling = New MediaItemScheduling()
        PeakFile = Nothing
        ' The waveform control gets the new empty item and no peak file, so the old item's
        ' waveform is not redrawn.
        WaveFormDisplay.MediaItem = _MediaItem
        WaveFormDisplay.PeakFile = Nothing
        WaveFormDisplay.UpdateDisplay(True)
        OpenEditorMode = EditMediaTypeEnum.WaveForm

        SetSelectionProperties(TimeSpan.Zero, TimeSpan.Zero)

        UpdateCaption()

        ' close the editor
        _AxEditor.Editor.Close()
        OpenEditorMode = EditMediaTypeEnum.WaveForm

        ' The player is closed only when it is not already idle.
        If _Player IsNot Nothing AndAlso _Player.State.Status <> MediaPlayerState.StatusEnum.Idle Then
            _Player.Close()
        End If

        PlayMode = PSQAudioEditorAx.PlayModeEnum.Mix

        ' clear the temp files
        If _TemporaryPathOverride > "" Then
            Try
                ' Only files directly in the override folder whose names contain "clipboard", in
                ' any letter case, are deleted. A file that cannot be deleted is skipped, and a
                ' failure to list the folder is ignored, so clearing never fails because of
                ' temporary files.
                For Each Filename As String In IO.Directory.GetFiles(_TemporaryPathOverride, "*.*", IO.SearchOption.TopDirectoryOnly)
                    If Filename.IndexOf("clipboard", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        Try
                            IO.File.Delete(Filename)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception

            End Try
        End If

        If (flags And DetailsFlagsEnum.CoverEditor) = 0 AndAlso _CurrentUser IsNot Nothing AndAlso _CurrentUser.Preferences.SmoothEdit.OpenFullEditOnLoad Then
            ' hide cover so we can display the full editor
        Else
            ' leave the cover up
        End If

        InhibitUpdatingMarkers = False
        ' ClearEdits runs after the reset, so the blank item does not start out marked as edited.
        ClearEdits()
        UpdateButtons()

        ' With the New flag, the full editor is opened on the blank item straight away.
        If (flags And DetailsFlagsEnum.[New]) <> 0 Then
            OpenFullEditor(flags)
        End If

        ' The command requery is queued on the dispatcher, so Next and Previous re-evaluate
        ' whether they can run after the current work has finished.
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       NextMediaItemCommand.RaiseCanExecuteChanged()
                                                       PreviousMediaItemCommand.RaiseCanExecuteChanged()
                                                   End Sub)

        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Shows the loaded item in the chosen mode, updates times, caption and buttons, and then sets
    ''' the keyboard focus. The whole method runs under a wait cursor.
    ''' </summary>
    Private Sub DisplayDetails(ByVal displayMode As EditMediaTypeEnum)
        Dim methodInfo As String = "displayMode:" & displayMode.ToString

        ___BRDebug.EnterMethod(methodInfo)

        Using New WaitCursor()
            methodInfo = "Allow Edit Info:" & _AllowEditInformation
            ___BRDebug.Append(methodInfo)

            If _AllowEditInformation Then
                With _MediaItem
                    Dim isValid As Boolean = My.Application.MediaEngine.Settings.NewMedia.AllowNonGlobalFormat OrElse Not (Not _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.Equals(.AudioFormat))
                End With
            End If


            ' display edit screen based on which way is selected
            If displayMode = EditMediaTypeEnum.Toggle Then
                ' Toggle becomes a concrete mode here: FullEdit when there is no current user or
                ' the user prefers the full editor on load, and WaveForm otherwise.
                If _CurrentUser Is Nothing Then
                    displayMode = EditMediaTypeEnum.FullEdit
                ElseIf _CurrentUser.Preferences.SmoothEdit.OpenFullEditOnLoad Then
                    displayMode = EditMediaTypeEnum.FullEdit
                Else
                    displayMode = EditMediaTypeEnum.WaveForm
                End If
            End If

            DisplayWaveform(displayMode)

            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           ScanWaveformCommand.RaiseCanExecuteChanged()
                                                       End Sub)

            methodInfo = "Calling CheckAndUpdateTimes"
            ___BRDebug.Append(methodInfo)

            ' Runs after DisplayWaveform, so the times are checked against whichever editor or
            ' preview was just opened.
            CheckAndUpdateTimes()

            ' Edits are cleared after loading, so the state changes made while the item is shown
            ' do not count as user edits.
            ClearEdits()

            UpdateCaption()
            UpdateButtons()

            Try
                ItemTitleTextBox.Focus()
            Catch ex As Exception

            End Try

            ' Focus moves to the content only when the user preference asks for it; otherwise it
            ' stays on the title box set just above. For audio, focus goes to whichever editor
            ' matches the open mode, and only if that editor is visible. For command items it goes
            ' to the command text.
            If _CurrentUser.Preferences.SmoothEdit.SetFocusToMediaContentOnLoad Then
                Select Case _MediaItem.ContentType
                    Case MediaItem.ContentTypesEnum.Audio
                        Try
                            Select Case _OpenEditorMode
                                Case EditMediaTypeEnum.FullEdit
                                    If _EditorHost.Visibility = Visibility.Visible Then
                                        _EditorHost.Focus()
                                    End If

                                Case Else
                                    If WaveFormDisplay.Visibility = Visibility.Visible Then
                                        WaveFormDisplay.Focus()
                                    End If
                            End Select
                        Catch ex As Exception
                            Select Case _OpenEditorMode
                                Case EditMediaTypeEnum.FullEdit
                                    If _EditorHost.Visibility = Visibility.Visible Then
                                        _EditorHost.Focus()
                                    End If

                                Case Else
                                    If WaveFormDisplay.Visibility = Visibility.Visible Then
                                        WaveFormDisplay.Focus()
                                    End If
                            End Select
                        End Try

                    Case MediaItem.ContentTypesEnum.Command
                        Try
                            CommandTextBox.Focus()
                        Catch ex As Exception

                        End Try
                End Select
            Else
                ' don't steal focus
            End If
        End Using

        ___BRDebug.ExitMethod()
    End Sub

    Public Property DisplayWaveformCommand As DelegateCommand(Of EditMediaTypeEnum?)

    ''' <summary>
    ''' A null mode is treated as WaveForm, so the command can be bound without a parameter.
    ''' </summary>
    Private Sub DisplayWaveform(ByVal displayMode As EditMediaTypeEnum?)
        If displayMode Is Nothing Then displayMode = EditMediaTypeEnum.WaveForm

        Select Case displayMode
            Case EditMediaTypeEnum.FullEdit
                ___BRDebug.Append("Calling OpenFullEditor")

                ' If the full editor cannot open the file, the user is told and the window is
                ' cleared with the New flag. That also opens the full editor on an empty item.
                If Not OpenFullEditor(DetailsFlagsEnum.None) Then
                    MessageBox.Show("The audio file could not be opened because it's corrupt or in an unsupported format", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ClearDetails(DetailsFlagsEnum.[New])

                    ___BRDebug.ExitMethod("File is corrupt")

                    Exit Sub        ' file is corrupt
                End If

            Case EditMediaTypeEnum.WaveForm
                ___BRDebug.Append("Checking for length for preview open")


                ' A preview is set up only when the item's content exists. Otherwise the mode and
                ' markers are still updated below.
                If _MediaItem.ContentExists = MediaItem.ContentExistsEnum.Yes Then
                    ' start at beginning and add original (MAYBE) times
                    Dim tempMediaItem As MediaItem = _MediaItem.DeepCopy

                    ' The cued copy runs from zero to the item's total length, so the preview
                    ' plays the whole file. The real item's start and end times are not changed.
                    tempMediaItem.MediaLength.Start = TimeSpan.Zero
                    tempMediaItem.MediaLength.End = tempMediaItem.TotalLength

                    _Player.CueItem(tempMediaItem)
                    ' Waveform peaks are loaded only when the database has peak files enabled. If
                    ' reading fails, PeakFile is reset to Nothing instead of keeping a partly read
                    ' file.
                    If _MyriadDatabase.DatabaseSettings.Media.PeakFilesEnabled Then
                        PeakFile = New PeakFile

                        If _PeakFile.ReadAudioPeakFile(_MediaItem.MediaLocation) = PeakFile.PeakFileErrorEnum.None Then

                            WaveFormDisplay.PeakFile = _PeakFile
                        Else
                            PeakFile = Nothing
                        End If

                        WaveFormDisplay.MediaItem = _MediaItem
                        WaveFormDisplay.UpdateDisplay(True)
                    End If
                End If

                OpenEditorMode = EditMediaTypeEnum.WaveForm

                UpdateZoomButtons()

                ___BRDebug.Append("Updating Markers")
                UpdateMarkers()

            ' Any other mode just falls back to the waveform mode, without loading anything.
            Case Else
                OpenEditorMode = EditMediaTypeEnum.WaveForm
        End Select
    End Sub

    Public Property TextColorBrush() As System.Windows.Media.Brush
        Get
            Return _TextColorBrush
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            ' When the stored brush is Nothing, the value is always assigned and a notification
            ' raised, even if the new value is also Nothing.
            If _TextColorBrush Is Nothing OrElse Not _TextColorBrush.Equals(value) Then
                _TextColorBrush = value
                NotifyPropertyChanged("TextColorBrush")
            End If
        End Set
    End Property


    Public Property ImportImageCommand As DelegateCommand

    ''' <summary>
    ''' Imports images for an item that is already saved in the database. Items that are not saved
    ''' get a message instead, because the import is keyed on the item's MediaId.
    ''' </summary>
    Private Sub ImportImage()
        If _MyriadDatabase IsNot Nothing AndAlso _MediaItem IsNot Nothing Then
            If Not _MediaItem.SavedInDatabase Then
                MessageBox.Show("You must save this item before you can add images to it", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                Dim filenames() As String

                Dim dialog As New Microsoft.Win32.OpenFileDialog

                With _MyriadDatabase.DatabaseSettings.Media
                    ' The dialog filter follows the database's default image extension. JPG and
                    ' GIF get their own filters, and any other value falls back to bitmap.
                    Select Case .DefaultImageFileExtension.ToUpper
                        Case "JPG"
                            dialog.Filter = "JPEG Files (*.jpg;*.jpe;*.jpeg)|*.jpg;*.jpe;*.jpeg|All Files (*.*)|*.*"
                            dialog.FileName = "*.JPG"
                            dialog.DefaultExt = "JPG"

                        Case "GIF"
                            dialog.Filter = "GIF Files (*.gif)|*.gif|All Files (*.*)|*.*"
                            dialog.FileName = "*.GIF"
                            dialog.DefaultExt = "GIF"

                        Case Else
                            dialog.Filter = "Bitmap Files (*.bmp)|*.bmp|All Files (*.*)|*.*"
                            dialog.FileName = "*.BMP"
                            dialog.DefaultExt = "BMP"
                    End Select
                End With

                dialog.FilterIndex = 0
                dialog.Title = "Select an image to import:"
                dialog.CheckFileExists = True
                dialog.Multiselect = True

                ' ShowDialog returns a nullable Boolean, so a cancelled dialog ends the import
                ' before any file is touched.
                If Not dialog.ShowDialog(Me) Then Exit Sub

                filenames = dialog.FileNames

                dialog = Nothing

                Using New WaitCursor()
                    For Each Filename As String In filenames
                        ' Each image gets the next 1-based slot after the existing ones. With two
                        ' images already present, the first picked file goes to slot 3 and the
                        ' next to slot 4, because the count grows as each import succeeds. A
                        ' failed import returns Nothing, is skipped, and does not use up a slot.
                        Dim newImage As MediaImage = _MyriadDatabase.Media.ImportImageForMediaItem(_MediaItem.MediaId, Filename, _MediaItem.ImageLocations.Count + 1, False)

                        If newImage IsNot Nothing Then
                            _MediaItem.ImageLocations.Add(newImage)
                        End If
                    Next
                End Using
                ImagesListbox.Items.Refresh()

                ' The item's last-updated time is written after the list refresh, and the call's
                ' returned task is not awaited here.
                _MyriadDatabase.Media.WriteItemLastUpdatedAsync(_MediaItem.MediaId, DateTime.UtcNow)
            End If
        End If
    End Sub

    Public Property RemoveImageCommand As DelegateCommand(Of MediaImage)

    ''' <summary>
    ''' Always returns True, so the remove command is never disabled by this check.
    ''' </summary>
    Private Function CanRemoveImage(ByVal imageToRemove As MediaImage) As Boolean
        Return True
    End Function

    Private Sub RemoveImage(ByVal imageToRemove As MediaImage)
        If _MyriadDatabase IsNot Nothing AndAlso imageToRemove IsNot Nothing Then
            ' The dialog defaults to No, and only a Yes answer lets the removal go ahead.
            If MessageBox.Show("This will remove this image immediately and cannot be undone, are you sure you want to continue?", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
                ' delete the files
                For Each ImageType As MediaImage.ImageTypeEnum In [Enum].GetValues(GetType(MediaImage.ImageTypeEnum))
                    Dim filename As String = imageToRemove.GetLocation(ImageType)

                    ' Every image type's file is deleted. The first failed delete is reported and
                    ' ends the method, so later types and the database reload are skipped.
                    If filename > "" AndAlso ___BRGeneral.CheckFileExists(filename) Then
                        Try
                            GeneralEx.DFSDelete(filename)
                        Catch ex As Exception
                            ___BRDebug.ReportError($"deleting the image '{filename}'", ex, False)
                            Exit Sub
                        End Try
                    End If
                Next

                ' some have been deleted, rearrange the remaining images into the empty slots
                Dim imageList As List(Of MediaImage) = _MediaItem.ImageLocations.ToList
                ' Every later image's files are moved back one slot by renaming them to the names
                ' of the image before it. For example, with images A, B and C and B removed, n
                ' runs only as 1, and C's files take B's file names.
                Dim iPtr As Integer = imageList.IndexOf(imageToRemove)
                Dim item As MediaImage

                For n As Integer = iPtr To imageList.Count - 1 - 1
                    item = imageList(n)

                    For Each ImageType As MediaImage.ImageTypeEnum In [Enum].GetValues(GetType(MediaImage.ImageTypeEnum))
                        Dim nextFilename As String = imageList(n + 1).GetLocation(ImageType)

                        If nextFilename > "" AndAlso ___BRGeneral.CheckFileExists(nextFilename) Then
                            Dim NewFilename As String = item.GetLocation(ImageType)

                            Try
                                ' RenameFile takes only a new file name, so each file stays in its
                                ' own folder and takes the earlier slot's name.
                                My.Computer.FileSystem.RenameFile(nextFilename, IO.Path.GetFileName(NewFilename))
                            Catch ex As Exception
                                ___BRDebug.ReportError($"renaming the image '{nextFilename}' to '{ IO.Path.GetFileName(NewFilename)}'", ex, False)
                                Exit Sub
                            End Try
                        End If
                    Next
                Next

                ' and update the database; the new list is shown
                _MediaItem.SetImageLocations (_MyriadDatabase.Media.ReadItemImages(_MediaItem.MediaId))
                ' The image list is read back from the database instead of being edited in memory.
                ' Raising MediaItem makes bindings to the item, including the images list, read it
                ' again.
                NotifyPropertyChanged(NameOf(MediaItem))
                _MyriadDatabase.Media.WriteItemLastUpdatedAsync(_MediaItem.MediaId, DateTime.UtcNow)
            End If
        End If
    End Sub

    Public Property SearchForImagesCommand As DelegateCommand

    Private Sub SearchForImages()
        With _MyriadDatabase.DatabaseSettings.Media
            ' Nothing happens when no search URL is set for smooth-edit images.
            Dim url As String = .SearchUrls(DatabaseSettings.MediaWallSettings.SearchUrlsEnum.SmoothEditImages).Url

            If url <> "" Then
                If Not .ImageSearchDisplayWarning OrElse MessageBox.Show("Before using any Images downloaded from the Internet most countries legally require you to obtain the permission of the Copyright Holder." & vbLf & vbLf & "Are you sure you want to continue?" & vbLf & vbLf & "(You can disable this Warning messsage via Database Settings>MediaWall Settings tab)", ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No Then
                    ' The URL is passed through the item's ProcessTags before it is opened in the
                    ' browser.
                    url = _MediaItem.ProcessTags(url)

                    WebUtilitiesShared.OpenWebpage(url)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' While _NoteTypes is still Nothing, the getter calls FillNoteTypesFromDatabase and returns
    ''' Nothing for this read. A later read returns the collection once it has been assigned.
    ''' Without a database it always returns Nothing.
    ''' </summary>
    Public Property NoteTypes As ObservableCollection(Of NoteType)
        Get
            If _MyriadDatabase Is Nothing Then Return Nothing
            If _NoteTypes Is Nothing Then
                FillNoteTypesFromDatabase()
                Return Nothing
            Else
                Return _NoteTypes
            End If
        End Get
        Private Set(ByVal value As ObservableCollection(Of NoteType))
            If _NoteTypes Is Nothing OrElse Not _NoteTypes.Equals(value) Then
                _NoteTypes = value
                NotifyPropertyChanged("NoteTypes")
            End If
        End Set
    End Property

    Public Property AddNoteCommand As DelegateCommand(Of NoteType.NotesTypeEnum?)

    ''' <summary>
    ''' A null note type adds nothing. The new empty note goes into the item's own Notes list and
    ''' into the bound Notes collection. The second add raises CollectionChanged, which marks the
    ''' window as edited.
    ''' </summary>
    Private Sub AddNote(ByVal notesType As NoteType.NotesTypeEnum?)
        If notesType IsNot Nothing Then
            Dim note As New MediaNote("", notesType)

            If _MediaItem?.Notes IsNot Nothing Then
                _MediaItem.Notes.Add(note)
            End If

            If _Notes IsNot Nothing Then
                Notes.Add(note)
            End If
        End If
    End Sub

    Public Property RemoveNoteCommand As DelegateCommand(Of MediaNote)

    ''' <summary>
    ''' Removes the note from both lists. Removing it from _Notes raises CollectionChanged, which
    ''' marks the window as edited.
    ''' </summary>
    Private Sub RemoveNote(ByVal note As MediaNote)
        If _MediaItem?.Notes IsNot Nothing Then
            _MediaItem.Notes.Remove(note)
        End If

        If _Notes IsNot Nothing Then
            _Notes.Remove(note)
        End If
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that _Notes_CollectionChanged follows whichever collection is
    ''' currently assigned.
    ''' </summary>
    Private WithEvents _Notes As TrulyObservableCollection(Of MediaNote)
    Public Property Notes As TrulyObservableCollection(Of MediaNote)
        Get
            ' The collection is created on first read, so bindings and AddNote never see Nothing
            ' from this getter.
            If _Notes Is Nothing Then _Notes = New TrulyObservableCollection(Of MediaNote)
            Return _Notes
        End Get
        Set(ByVal value As TrulyObservableCollection(Of MediaNote))
            If _Notes Is Nothing OrElse Not _Notes.Equals(value) Then
                _Notes = value
                NotifyPropertyChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any add, remove or replace in the bound notes collection sets IsEdited.
    ''' </summary>
    Private Sub _Notes_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Notes.CollectionChanged
        IsEdited = True
    End Sub

    ''' <summary>
    ''' Builds a new collection on each read, filtered to one note type. Adding to or removing from
    ''' the result does not change _MediaItem.Notes. Returns Nothing when no item is loaded.
    ''' </summary>
    Public ReadOnly Property NotesByType(ByVal noteType As NoteType.NotesTypeEnum) As ObservableCollection(Of MediaNote)
        Get
            If _MediaItem Is Nothing Then
                Return Nothing
            Else
                Return New ObservableCollection(Of MediaNote)((From Item In _MediaItem.Notes Where Item.NoteType = noteType).ToList)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so that handlers elsewhere in the class can react to its events.
    ''' </summary>
    Private WithEvents _CustomFieldsDisplay As TrulyObservableCollection(Of SmoothEditCustomFieldClass)
End Class

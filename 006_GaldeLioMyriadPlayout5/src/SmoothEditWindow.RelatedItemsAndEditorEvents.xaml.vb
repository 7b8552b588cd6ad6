#Region " Imports "

Imports System.ComponentModel
Imports System.Windows.Input

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.Multimedia5


Imports DevComponents

Imports System.Windows.Forms.Integration

Imports Microsoft.Win32

Imports System.Windows

#End Region

Partial Public Class SmoothEditWindow
    Inherits WpfRibbon.RibbonWindow
    Implements INotifyPropertyChanged

#Region " Fields "

    '' The current or default open mode for the Smooth Editor

    '' What kind of timing updating are we doing (none, intro mid, cue, fade, etc) so we can track it

    '' The master copy of the Audio Editor control, wrapped in a Windows Forms host to put it on to a WPF window!

#End Region

#Region " Loading "

#Region " Public Properties "

#End Region


#End Region

#Region " Audio Editor Events "

#End Region

#Region " Tables "

#End Region


#Region " Related Media Items "

    Private Sub _RelatedMediaItemsViewModel_CollectionChanged(ByVal sender As System.Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _RelatedMediaItemsViewModel.CollectionChanged
        ' Copy the view model's list into the media item in place. Existing slots are overwritten
        ' by index, extra items are appended, and surplus tail items are removed. For example, 3
        ' current and 2 new leaves the first two replaced and the third removed.
        Dim currentItems = _MediaItem.RelatedMediaItems
        Dim newItems = _RelatedMediaItemsViewModel

        '' Make sure the related items are in the same order
        For i = 0 To newItems.Count - 1
            If i < currentItems.Count Then
                currentItems(i) = newItems(i).MediaItem
            Else
                currentItems.Add(newItems(i).MediaItem)
            End If
        Next
        While currentItems.Count > newItems.Count
            ' Trim until both lists have the same count.
            currentItems.Remove(currentItems.Last)
        End While

        '' Select the first item if there's not an item selected
        If newItems.Count > 0 And newItems.SelectedIndex < 0 Then
            newItems.SelectedIndex = 0
        End If
        currentItems = Nothing
    End Sub

    Private Sub _RelatedMediaItemsViewModel_SelectedMediaItemChangedEvent(ByVal sender As GaldeLio.MyriadDatabaseCore5.MediaItemsViewModel, ByVal selectedItem As GaldeLio.MyriadDatabaseCore5.MediaItemViewModel) Handles _RelatedMediaItemsViewModel.SelectedMediaItemChangedEvent
        ' Selection events can arrive before a media item is assigned.
        If _MediaItem Is Nothing Then Return
        If selectedItem Is Nothing Then
            _MediaItem.SelectedRelatedMediaItemIndex = -1
            Return
        End If
        ' The index is stored rather than the item. It stays valid because the CollectionChanged
        ' handler keeps both lists in the same order.
        _MediaItem.SelectedRelatedMediaItemIndex = _RelatedMediaItemsViewModel.SelectedIndex
    End Sub


    Private Sub _RelatedMediaItemsViewModel_DragDropPreviewEvent(ByVal sender As MediaItemsViewModel, ByVal e As MediaItemsViewModel.DragDropEventArgs) Handles _RelatedMediaItemsViewModel.DragDropPreviewEvent
        If Me._MediaItem Is Nothing Then Return
        If e Is Nothing OrElse e.MediaItem Is Nothing Then Return

        '' Make sure that the media item being dragged onto the control 
        '' isn't this media item itself.
        If e.MediaItem.MediaId.Equals(Me._MediaItem.MediaId) Then
            ' Marking the event handled rejects the drop.
            e.Handled = True
            Exit Sub
        End If


        '' Rule 2007-09-26
        '' Don't mix and match content types!  If the first item already in the list is a commercial content
        '' type, then don't let you drop one from a cart into the list.
        If _RelatedMediaItemsViewModel.Count > 0 Then
            ' Only the first item's type is compared, so every item must match it. An empty list
            ' accepts any type.
            Dim currentMediaItemType = _RelatedMediaItemsViewModel.First().MediaItem.EffectiveContentType
            Dim DragdropItemContentType = e.MediaItem.EffectiveContentType

            Dim msg As String

            '' don't mix and match types
            If DragdropItemContentType <> currentMediaItemType Then
                msg = "You can't mix and match different Content Types in the list for a Media item"
                MessageBox.Show(msg, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the self-link check runs while dragging. The content type check and its message wait
    ''' until the drop.
    ''' </summary>
    Private Sub _RelatedMediaItemsViewModel_DragOverPreviewEvent(ByVal sender As MediaItemsViewModel, ByVal e As MediaItemsViewModel.DragDropEventArgs) Handles _RelatedMediaItemsViewModel.DragOverPreviewEvent
        If Me._MediaItem Is Nothing Then Return
        If e Is Nothing OrElse e.MediaItem Is Nothing Then Return

        '' Make sure that the media item being dragged onto the control 
        '' isn't this media item itself.
        If e.MediaItem.MediaId.Equals(Me._MediaItem.MediaId) Then
            e.Handled = True
            Return
        End If
    End Sub

    Public ReadOnly Property RemoveMediaListItemCommand As DelegateCommand(Of MediaItemViewModel)
        Get
            Return _RemoveMediaListItemCommand
        End Get
    End Property

    Private Sub RemoveMediaListItem(ByVal item As MediaItemViewModel)
        If item Is Nothing Then Return
        _RelatedMediaItemsViewModel.Remove(item)
    End Sub

    Public ReadOnly Property AddMediaListItemCommand As DelegateCommand
        Get
            Return _AddMediaListItemCommand
        End Get
    End Property

    Private Sub AddMediaListItem()
        If Me._MediaItem Is Nothing Then Return
        '' Now add something to the list!
        Dim SelectedItem As MediaItem = DbCoreShared.BrowseForMediaItem(Me.MyriadDatabase, StationId, Me.CurrentUser, Me, 0, MyriadMediaEngineCore5.MediaItem.ContentTypesEnum.Music)
        If SelectedItem Is Nothing Then Exit Sub

        '' Make sure that the media item being dragged onto the control 
        '' isn't this media item itself.
        If SelectedItem.MediaId.Equals(Me._MediaItem.MediaId) Then
            Dim msg As String = "You cannot add this Media item to itself!"
            MessageBox.Show(msg, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        '' Rule 2007-09-26
        '' Don't mix and match content types!  If the first item already in the list is a commercial content
        '' type, then don't let you drop one from a cart into the list.

        If _RelatedMediaItemsViewModel.Count > 0 Then
            Dim currentMediaItemType = _RelatedMediaItemsViewModel.First().MediaItem.EffectiveContentType
            Dim DragdropItemContentType = SelectedItem.EffectiveContentType

            Dim msg As String

            '' don't mix and match types
            If DragdropItemContentType <> currentMediaItemType Then
                msg = "You can't mix and match different Content Types in the list for a Media item"
                MessageBox.Show(msg, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
        End If

        ' Build the row only after both checks pass, so a rejected item never touches the list.
        Dim Item As New MediaItemViewModel(SelectedItem, False)
        DbCoreShared.SetMediaItemViewModelFromDatabase(Item, MyriadDatabase, StationId)
        ' Adding raises CollectionChanged, which copies the new item into the media item's related
        ' list.
        Me._RelatedMediaItemsViewModel.Add(Item)
    End Sub

#End Region

#Region " Audio Editor Commands "

    Public ReadOnly Property HasCommands As Boolean
        Get
            Return _HasCommands
        End Get
    End Property

    Public ReadOnly Property AvailableCommands As List(Of SmoothEditCommandCategory)
        Get
            ' Built once on first read and cached. Categories are sorted by area, and commands
            ' within each category by format.
            If _AvailableCommands Is Nothing Then
                _AvailableCommands = New List(Of SmoothEditCommandCategory)
                Dim query = (From command In Processor.GetAllCommands Group command By command.Area Into GroupCommands = Group
                    Order By Area).ToList().Select(Function(c) c.GroupCommands)

                For Each commandGroup In query
                    If commandGroup.Any Then
                        Dim CommandCategory As New SmoothEditCommandCategory With {
                      .CategoryType = commandGroup.FirstOrDefault.Area}

                        CommandCategory.Commands = commandGroup.OrderBy(Function(c) c.Format).ToList()
                        _AvailableCommands.Add(CommandCategory)
                    End If
                Next
            End If
            Return _AvailableCommands
        End Get
    End Property

    Private Sub CommandsTreeItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim node As WPF.Controls.AdvTreeNode = TryCast(sender, WPF.Controls.AdvTreeNode)
        If node Is Nothing Then Return

        With node
            If TypeOf .DataContext Is CommandDetailsStructure Then
                Dim command As CommandDetailsStructure = DirectCast(.DataContext, CommandDetailsStructure)
                ' Replace the selection with the command and a line break. The inserted text
                ' becomes the selection, so the next line moves the caret past it and repeated
                ' double-clicks add commands one after another.
                Me.CommandTextBox.SelectedText = $"{command.Format}" + vbCrLf
                Me.CommandTextBox.SelectionStart = Me.CommandTextBox.SelectionStart + Me.CommandTextBox.SelectionLength
                Me.CommandTextBox.SelectionLength = 0
                command = Nothing
                Return
            End If
        End With
    End Sub

#End Region

    Public Function OpenFullEditor(flags As DetailsFlagsEnum) As Boolean
        ___BRDebug.EnterMethod()
        If Me.MediaItem Is Nothing Then
            ___BRDebug.ExitMethod("no media item")
            Return False
        End If
        ' Runs FEOK on the window's UI thread and waits for the result, so this can be called from
        ' another thread.
        Dim OK = Me.Dispatcher.Invoke(Function() FEOK())
        ___BRDebug.ExitMethod()
        Return OK
    End Function


    Private Sub _AxEditor_BlockOperation(sender As Object, e As AxPSqAUDIOEDITOR2Lib._IAudioEditor2Events_BlockOperationEvent) Handles _AxEditor.BlockOperation
        ' The progress bar is shown on the first progress report of a block operation.
        If Not _progressVisible Then DisplayProgressBar("")
        Me.Progress.CurrentActionProgress = e.percent
    End Sub


    Private Sub _AxEditor_ChangeMarker(sender As Object, e As AxPSqAUDIOEDITOR2Lib._IAudioEditor2Events_ChangeMarkerEvent) Handles _AxEditor.ChangeMarker
        '' Only react in the full editor mode, and not while loading or while the markers
        '' are being updated from here (prevents it becoming an infinite loop of updates!)
        If Not Me._isLoading AndAlso (Me._openEditorMode = EditMediaTypeEnum.FormatFullEditorDialog) AndAlso Not _editorMarkersBeingUpdated Then
            '' Now get this marker value!
            With _AxEditor.Editor
                Dim Markers = .Markers

                ' Select the marker named by the event first, because the Position, Length and
                ' Note reads below refer to whichever marker Num points at.
                Markers.Num = e.num
                ' Clamp the position and length to the audio's sample count, so a marker outside
                ' the file can't produce a time before 0 or past the end.
                Dim valuePosition As Integer = ModGeneral.ToRange(Markers.Position, 0, _AxEditor.Editor.Position.TotalSamples)
                Dim valueLength As Integer = ModGeneral.ToRange(Markers.Length, 0, _AxEditor.Editor.Position.TotalSamples)

                ' The marker note text is parsed with Val, so text that isn't numeric gives 0.
                Dim valueNote As MediaItemTimingPointsEnum = CInt(Val(Markers.Note))
                Dim timeAt As TimeSpan = _AxEditor.GetTimeFromSamples(valuePosition)
                Dim timeLength As TimeSpan = _AxEditor.GetTimeFromSamples(valueLength)

                '' Set the updating timing so that we don't get into infinite loops
                Select Case valueNote
                    Case MediaItemTimingPointsEnum.Intro
                        Me._editorUpdatingTiming = MediaItemTimingPointsEnum.Intro
                        Me._MediaItem.Intro.SetStartAndEnd(timeAt, timeAt + timeLength)

                        '' If the extro starts before the end of the intro then
                        '' push it along to make sure it doesn't end up before the intro
                        If Me._MediaItem.Intro.End > Me._MediaItem.Extro.Start Then
                            ' Keep the extro starting 10 ms after the intro ends. For example, an
                            ' intro end of 12.50 s moves the extro start to 12.51 s.
                            Me._MediaItem.Extro.Start = Me._MediaItem.Intro.End.Add(TimeSpan.FromSeconds(0.01))
                        End If
                    Case MediaItemTimingPointsEnum.IntroMiddle
                        Me._editorUpdatingTiming = MediaItemTimingPointsEnum.IntroMiddle
                        Me._MediaItem.Intro.Middle = timeAt
                    Case MediaItemTimingPointsEnum.Extro
                        Me._editorUpdatingTiming = MediaItemTimingPointsEnum.Extro
                        ' The extro always runs to the end of the media, whatever length the
                        ' marker has.
                        Me._MediaItem.Extro.SetStartAndEnd(timeAt, Me._MediaItem.MediaLength.End)
                    ' Notes 1000 to 1999 stand for loops, with the loop index equal to the note
                    ' minus 1000 (1002 is Loops(2)). A note beyond the last loop is ignored.
                    Case 1000 To 1999
                        Me._editorUpdatingTiming = valueNote
                        Dim loopIndex As Integer = valueNote - 1000
                        If (loopIndex >= 0) And (loopIndex <= (Me._MediaItem.Loops.Count - 1)) Then
                            Me._MediaItem.Loops(loopIndex).SetStartAndEnd(timeAt, timeAt + timeLength)
                        End If
                    Case MediaItemTimingPointsEnum.Cue
                        Me._editorUpdatingTiming = MediaItemTimingPointsEnum.Cue
                        Me._MediaItem.Hook.SetStartAndEnd(timeAt, timeAt + timeLength)
                End Select
                ' Cleared before CheckTimings runs, so only the assignment above is tagged with
                ' the marker's timing type.
                Me._editorUpdatingTiming = MediaItemTimingPointsEnum.None
                Me._MediaItem.CheckTimings()
                Me.SetTextEdited()
            End With
        End If
    End Sub


    Private Sub _AxEditor_ChangePlayPosition(sender As Object, e As EventArgs) Handles _AxEditor.ChangePlayPosition
        With _AxEditor
            Me.UpdateAudioPosition(.GetCurrentPosition, False)
        End With
    End Sub

    Private Sub _AxEditor_ChangePosition(sender As Object, e As EventArgs) Handles _AxEditor.ChangePosition
        With _AxEditor
            ' While playing, the VUMeter handler updates the position instead, so this handler
            ' only does it when paused.
            If .Status = MyriadAXWrappers5.PSQAudioEditorAx.PSQAudioEditorStatus.Paused Then
                Me.UpdateAudioPosition(.GetCurrentPosition, False)
            End If
        End With
        WaveHighlightChanged() ' to update the selection length
    End Sub


    Private Sub _AxEditor_EditorDoubleClick(sender As Object, e As EventArgs) Handles _AxEditor.EditorDoubleClick
        AudioSelectAll()
    End Sub

    Private Sub _AxEditor_EndOperation(sender As Object, e As EventArgs) Handles _AxEditor.EndOperation
        '' We have finished loading the audio file into the control!
        If (Me._openEditorMode = EditMediaTypeEnum.FormatFullEditorDialog) AndAlso Not Me._processingEndOperation Then
            Me._processingEndOperation = True
            HideProgressBar()

            '' Check that the start and end are in the right order
            CheckAndUpdateTimes(False)
            ''I think this updates the internal position
            _AxEditor_ChangePosition(sender, Nothing)
            '' Populate the available transport buttons
            UpdateButtons()
            UpdateZoomButtons()
            Me._processingEndOperation = False
        End If
    End Sub

    Private Sub _AxEditor_EndPlay(sender As Object, e As EventArgs) Handles _AxEditor.EndPlay
        ' Reset the meters to zero once playback ends, since no further meter events arrive.
        CurrentLevels = New Multimedia5.LevelsStructure(0, 0)
        TransportStatus = SmoothEditTransportStatusEnum.StatusIdle
        UpdateButtons()
        _AxEditor_ChangePosition(sender, Nothing)
    End Sub

    Private Sub _AxEditor_VUMeter(sender As Object, e As AxPSqAUDIOEDITOR2Lib._IAudioEditor2Events_MeterEvent) Handles _AxEditor.VUMeter
        Dim newLevels As Multimedia5.LevelsStructure
        With _AxEditor
            If .Status = MyriadAXWrappers5.PSQAudioEditorAx.PSQAudioEditorStatus.Paused Then
                ' Paused audio reports its levels as 0 before the conversion below.
                e.levelLeft = 0
                e.levelRight = 0
            End If
            ' The level is treated as decibels and scaled against 32768 full scale, so 90.3 gives
            ' about 100 and 0 gives about 0.003, not exactly zero. A paused editor therefore shows
            ' a near-zero reading.
            Dim left = 100 * (Math.Pow(10, e.levelLeft / 20) / 32768)
            Dim right = 100 * (Math.Pow(10, e.levelRight / 20) / 32768)

            newLevels = New Multimedia5.LevelsStructure(left, right)
            CurrentLevels = newLevels

            ' During playback the meter events also drive the position display.
            If .Status = MyriadAXWrappers5.PSQAudioEditorAx.PSQAudioEditorStatus.Playing Then
                With _AxEditor.Editor.Position
                    Me.UpdateAudioPosition(_AxEditor.GetTimeFromSamples(.CurrentPosition), False)
                End With
            End If
        End With
    End Sub

#Region " Audio Editor Marker Display "

#End Region

    Private Sub WaveFormDisplay_CurrentViewChangedEvent(sender As WaveformDisplay, e As WaveformDisplay.SampleRangeChangedEventArgs) Handles WaveFormDisplay.CurrentViewChangedEvent
        UpdateZoomButtons()
    End Sub

End Class

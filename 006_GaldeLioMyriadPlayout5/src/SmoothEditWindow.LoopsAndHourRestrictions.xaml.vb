' Adds the window's bindable lists of metadata choices, its loop editing and its hour-restriction
' grid and presets. Loop commands change both the media item's Loops list and the bound Loops
' collection, then redraw markers, and any change to the bound collection sets IsEdited. The hour
' grid works in two steps: a cell press records that hour's current state, and the release applies
' the opposite state to every selected hour cell, then clears the selection and refreshes the
' grid. Hour-restriction presets hold JSON lists of DayHourRestriction that are copied into
' MediaItemScheduling, or deleted from the database after the user confirms.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.LibraryDatabase5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Presets
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadAXWrappers5.PSQAudioEditorAx
Imports DevComponents.WpfRibbon
Imports Newtonsoft.Json
Imports Prism.Commands
Imports ReadOnlyAttribute = Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ReadOnlyAttribute

Partial Public Class SmoothEditWindow

    Inherits RibbonWindow
    Implements INotifyPropertyChanged

#Region "Properties"

#Region "Custom Metadata Fields"

    ''' <summary>
    ''' Each list property here follows one rule: the setter assigns and notifies whenever the
    ''' stored list is Nothing or is not Equals to the new value. For List(Of String) that is
    ''' reference equality, so a different list with the same names still notifies, and setting
    ''' Nothing over a list stores Nothing and notifies.
    ''' </summary>
    Public Property AvailableComposers As List(Of String)
        Get
            Return _AvailableComposers
        End Get
        Set(value As List(Of String))
            If _AvailableComposers Is Nothing OrElse
                    Not _AvailableComposers.Equals(value) Then
                _AvailableComposers = value
                NotifyPropertyChanged(NameOf(AvailableComposers))
            End If
        End Set
    End Property

    Public Property AvailableLyricists As List(Of String)
        Get
            Return _AvailableLyricists
        End Get
        Set(value As List(Of String))
            If _AvailableLyricists Is Nothing OrElse
                    Not _AvailableLyricists.Equals(value) Then
                _AvailableLyricists = value
                NotifyPropertyChanged(NameOf(AvailableLyricists))
            End If
        End Set
    End Property

    Public Property AvailablePublishers As List(Of String)
        Get
            Return _AvailablePublishers
        End Get
        Set(value As List(Of String))
            If _AvailablePublishers Is Nothing OrElse
                    Not _AvailablePublishers.Equals(value) Then
                _AvailablePublishers = value
                NotifyPropertyChanged(NameOf(AvailablePublishers))
            End If
        End Set
    End Property

    Public Property AvailablePromoters As List(Of String)
        Get
            Return _AvailablePromoters
        End Get
        Set(value As List(Of String))
            If _AvailablePromoters Is Nothing OrElse
                    Not _AvailablePromoters.Equals(value) Then
                _AvailablePromoters = value
                NotifyPropertyChanged(NameOf(AvailablePromoters))
            End If
        End Set
    End Property

    Public Property AvailableAddresss As List(Of String)
        Get
            Return _AvailableAddresss
        End Get
        Set(value As List(Of String))
            If _AvailableAddresss Is Nothing OrElse
                    Not _AvailableAddresss.Equals(value) Then
                _AvailableAddresss = value
                NotifyPropertyChanged(NameOf(AvailableAddresss))
            End If
        End Set
    End Property

    Public Property AvailablePRSs As List(Of String)
        Get
            Return _AvailablePRSs
        End Get
        Set(value As List(Of String))
            If _AvailablePRSs Is Nothing OrElse
                    Not _AvailablePRSs.Equals(value) Then
                _AvailablePRSs = value
                NotifyPropertyChanged(NameOf(AvailablePRSs))
            End If
        End Set
    End Property


    Public Property AvailableCopyrightCustom1s As List(Of String)
        Get
            Return _AvailableCopyrightCustom1s
        End Get
        Set(value As List(Of String))
            If _AvailableCopyrightCustom1s Is Nothing OrElse
                    Not _AvailableCopyrightCustom1s.Equals(value) Then
                _AvailableCopyrightCustom1s = value
                NotifyPropertyChanged(NameOf(AvailableCopyrightCustom1s))
            End If
        End Set
    End Property

    Public Property AvailableCopyrightCustom2s As List(Of String)
        Get
            Return _AvailableCopyrightCustom2s
        End Get
        Set(value As List(Of String))
            If _AvailableCopyrightCustom2s Is Nothing OrElse
                    Not _AvailableCopyrightCustom2s.Equals(value) Then
                _AvailableCopyrightCustom2s = value
                NotifyPropertyChanged(NameOf(AvailableCopyrightCustom2s))
            End If


        End Set

    End Property

    Public Property AvailableCopyrightCustom3s As List(Of String)
        Get
            Return _AvailableCopyrightCustom3s
        End Get
        Set(value As List(Of String))
            If _AvailableCopyrightCustom3s Is Nothing OrElse
                    Not _AvailableCopyrightCustom3s.Equals(value) Then
                _AvailableCopyrightCustom3s = value
                NotifyPropertyChanged(NameOf(AvailableCopyrightCustom3s))
            End If
        End Set
    End Property

    Public Property AvailableCopyrightCustom4s As List(Of String)
        Get
            Return _AvailableCopyrightCustom4s
        End Get
        Set(value As List(Of String))
            If _AvailableCopyrightCustom4s Is Nothing OrElse
                    Not _AvailableCopyrightCustom4s.Equals(value) Then
                _AvailableCopyrightCustom4s = value
                NotifyPropertyChanged(NameOf(AvailableCopyrightCustom4s))
            End If
        End Set
    End Property

#End Region
#Region "Move to another Class once working"
#Region "Looping"

    ''' <summary>
    ''' The getter creates an empty collection on first read, so bindings and AddNewLoop never see
    ''' Nothing. Because _Loops.CollectionChanged is wired with Handles, assigning a new collection
    ''' through the setter moves the handler to that collection.
    ''' </summary>
    Public Property Loops As TrulyObservableCollection(Of MediaLoopTiming)
        Get
            If _Loops Is Nothing Then _Loops = New TrulyObservableCollection(Of MediaLoopTiming)
            Return _Loops
        End Get
        Set(value As TrulyObservableCollection(Of MediaLoopTiming))
            If _Loops Is Nothing OrElse
                    Not _Loops.Equals(value) Then
                _Loops = value
                NotifyPropertyChanged(NameOf(Loops))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only Replace actions refresh markers here. Each replaced item's index is looked up in
    ''' _MediaItem.Loops, not in this collection, and marker slot = Loop00Start + index, so the
    ''' second loop (index 1) uses Loop00Start + 1. Items not found (index -1) are skipped. Every
    ''' action, including Add and Remove, sets IsEdited.
    ''' </summary>
    Private Sub _Loops_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Loops.CollectionChanged
        If e.Action = NotifyCollectionChangedAction.Replace Then
            ' update the ULVM with any changes made to the segment list
            For Each item As MediaLoopTiming In e.NewItems

                Dim itemIndex As Integer = _MediaItem.Loops.IndexOf(item)
                If itemIndex >= 0 Then
                    UpdateMarker(CInt(MediaItemTimingPointsEnum.Loop00Start) + itemIndex)
                End If
            Next
        End If
        IsEdited = True
    End Sub

#Region "Adding"
    Public Property AddLoopCommand As DelegateCommand

    ''' <summary>
    ''' Disabled while loading or with no media item; otherwise enabled only when the media item has
    ''' a length.
    ''' </summary>
    Private Function CanAddLoop() As Boolean
        If _IsLoading Then Return False
        If _MediaItem Is Nothing Then Return False
        ' we can determine if the selection sort of makes 
        ' sense, but right now we don't have that.
        ' we have all items that have length and return them.
        ' otherwise length and start/end must not be zero
        Return _MediaItem.HasLength
    End Function

    ''' <summary>
    ''' Builds the new loop from the current selection, or, with no selection, from the playhead: at
    ''' 10 s that gives 10 s to 12 s.
    ''' </summary>
    Private Sub AddNewLoop()
        If _MediaItem IsNot Nothing Then
            Dim loopName As String
            Dim newStart As TimeSpan
            Dim newEnd As TimeSpan
            newStart = SelectedStartTime
            newEnd = SelectedEndTime
            If Not HasMediaSelection Then
                newStart = CurrentPosition
                newEnd = CurrentPosition.Add(TimeSpan.FromSeconds(2))
            End If
            Dim matchingLoops = (From l In _MediaItem.Loops
                                 Where l.Start = newStart AndAlso l.End = newEnd
                                 Select l
                                )

            ' An exact copy of an existing loop is ignored silently. This check runs before the
            ' single-loop check, so a copy gets no message.
            If matchingLoops.Count > 0 Then Exit Sub

            ' At most one loop is allowed: when any exists, the user is warned and nothing is
            ' added.
            If _MediaItem.Loops IsNot Nothing AndAlso _MediaItem.Loops.Count >= 1 Then
                MessageBox.Show(
                    "You can only have a single Looping section",
                    GetApplicationTitle,
                    MessageBoxButton.OK,
                    MessageBoxImage.Exclamation
                    )
                Exit Sub
            End If


            Dim mt As New MediaLoopTiming(newStart, newEnd)
            ' A zero-length selection becomes a two-second loop, cut short at the media end: start
            ' 10 s gives 12 s, but with media ending at 11 s the end is 11 s.
            If mt.Length = TimeSpan.Zero Then mt.End = Min(mt.Start + TimeSpan.FromSeconds(2), _MediaItem.MediaLength.End)

            Dim segIndex = 1

            loopName = mt.Caption

            Do While (From s In _MediaItem.Loops
                      Where s.Caption = loopName
                     ).ToList.Count > 0
                segIndex += 1
                loopName = mt.Caption & " " & ToInvariantString(segIndex)
            Loop

            mt.Caption = loopName


            ' The loop goes into the media item's list first and then into the bound collection.
            ' The second Add raises CollectionChanged, which sets IsEdited.
            _MediaItem.Loops.Add(mt)

            Loops.Add(mt)
            _MediaItem.UpdateLoopMarkers()


            ' The new loop is last in the media item's list, so its marker slot is Loop00Start +
            ' Count - 1; for the first loop that is Loop00Start itself.
            UpdateMarker(CInt(MediaItemTimingPointsEnum.Loop00Start) + _MediaItem.Loops.Count - 1)

            ' The nudge commands take a loop argument, and a loop now exists, so their enabled
            ' state is checked again.
            NudgeLoopStartLeftCommand.RaiseCanExecuteChanged()
            NudgeLoopStartRightCommand.RaiseCanExecuteChanged()
            NudgeLoopEndLeftCommand.RaiseCanExecuteChanged()
            NudgeLoopEndRightCommand.RaiseCanExecuteChanged()
        End If
    End Sub
#End Region
#Region "Removing Loop"
    Public Property RemoveLoopCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Removes the loop from both lists, then redraws every marker rather than one. Marker slots
    ''' follow list positions, so a removal can move the loops after it to other slots.
    ''' </summary>
    Private Sub RemoveLoop(loopItem As MediaLoopTiming)
        If _MediaItem IsNot Nothing AndAlso
            loopItem IsNot Nothing Then
            _MediaItem.Loops.Remove(loopItem)
            Loops.Remove(loopItem)
            _MediaItem.UpdateLoopMarkers()
            UpdateMarkers()
        End If
    End Sub
#End Region
#Region "Playing"
    Public Property PlayLoopCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Seeks to the loop start, selects the loop and sets loop play mode. PlayPauseToggle runs only
    ''' when the transport is not already playing, because toggling during playback would pause it.
    ''' The nudge methods call this to restart playback from the moved bounds.
    ''' </summary>
    Private Sub PlayLoop(loopItem As MediaLoopTiming)
        If _MediaItem IsNot Nothing AndAlso
            loopItem IsNot Nothing Then
            SeekToPosition(loopItem.Start)
            SetSelection(loopItem.Start, loopItem.Length)
            PlayMode = PlayModeEnum.Loop
            If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then PlayPauseToggle()
        End If
    End Sub
#End Region
#Region "Zooming"
    Public Property ZoomLoopCommand As DelegateCommand(Of MediaLoopTiming)
    ''' <summary>
    ''' Selects the loop, zooms the view to that selection, then refreshes the editor control so the
    ''' new zoom is drawn.
    ''' </summary>
    Private Sub ZoomLoop(loopItem As MediaLoopTiming)
        If _MediaItem IsNot Nothing AndAlso
            loopItem IsNot Nothing Then
            SetSelection(loopItem.Start, loopItem.Length)
            ZoomExecute(SmoothEditZoomModeEnum.Selection)
            _AxEditor.Editor.Refresh()

        End If
    End Sub
#End Region
#Region "Nudge"
    Public Property NudgeLoopStartLeftCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Disabled once the loop start is at or before the media start, since a step left could go no
    ''' further.
    ''' </summary>
    Private Function CanNudgeLoopStartLeft(loopItem As MediaLoopTiming) As Boolean
        If loopItem Is Nothing Then Return False
        If _MediaItem Is Nothing Then Return False
        If loopItem.Start <= _MediaItem.MediaLength.Start Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Moves the loop start 0.02 s earlier, or 0.04 s with either Shift key down. For example, 5.00
    ''' s becomes 4.98 s, or 4.96 s with Shift.
    ''' </summary>
    Private Sub NudgeLoopStartLeft(loopItem As MediaLoopTiming)
        If loopItem Is Nothing OrElse
        _MediaItem Is Nothing Then Exit Sub
        Dim wasPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)

        Dim seconds As Single = -0.02
        If Keyboard.IsKeyDown(Key.LeftShift) Or
            Keyboard.IsKeyDown(Key.RightShift) Then seconds *= 2

        Dim newStart As TimeSpan = loopItem.Start.Add(TimeSpan.FromSeconds(seconds))
        ' The result is passed through ToRange with the media start and end as bounds only when
        ' the media has a length; otherwise the moved value is used as it is.
        If _MediaItem.MediaLength.HasLength Then newStart = ToRange(newStart, _MediaItem.MediaLength.Start, _MediaItem.MediaLength.End)
        loopItem.Start = newStart
        ' Playback captured before the change is restarted through PlayLoop, so the loop is heard
        ' again with its new start.
        If wasPlaying Then PlayLoop(loopItem)
    End Sub

    Public Property NudgeLoopStartRightCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Disabled once the loop start is at or past the media end.
    ''' </summary>
    Private Function CanNudgeLoopStartRight(loopItem As MediaLoopTiming) As Boolean
        If loopItem Is Nothing Then Return False
        If _MediaItem Is Nothing Then Return False
        If loopItem.Start >= _MediaItem.MediaLength.End Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Same as NudgeLoopStartLeft but steps later: 5.00 s becomes 5.02 s, or 5.04 s with Shift,
    ''' with the same media bounds applied.
    ''' </summary>
    Private Sub NudgeLoopStartRight(loopItem As MediaLoopTiming)
        If loopItem Is Nothing OrElse
        _MediaItem Is Nothing Then Exit Sub

        Dim wasPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)
        Dim seconds As Single = 0.02
        If Keyboard.IsKeyDown(Key.LeftShift) Or
            Keyboard.IsKeyDown(Key.RightShift) Then seconds *= 2

        Dim newStart As TimeSpan = loopItem.Start.Add(TimeSpan.FromSeconds(seconds))
        If _MediaItem.MediaLength.HasLength Then newStart = ToRange(newStart, _MediaItem.MediaLength.Start, _MediaItem.MediaLength.End)
        loopItem.Start = newStart
        If wasPlaying Then PlayLoop(loopItem)

    End Sub

    Public Property NudgeLoopEndLeftCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Tests the loop end against the media start, mirroring the start-left check.
    ''' </summary>
    Private Function CanNudgeLoopEndLeft(loopItem As MediaLoopTiming) As Boolean
        If loopItem Is Nothing Then Return False
        If _MediaItem Is Nothing Then Return False
        If loopItem.End <= _MediaItem.MediaLength.Start Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Moves the loop end 0.02 s earlier, or 0.04 s with Shift, and restarts playback if it was
    ''' playing.
    ''' </summary>
    Private Sub NudgeLoopEndLeft(loopItem As MediaLoopTiming)
        If loopItem Is Nothing OrElse
        _MediaItem Is Nothing Then Exit Sub
        Dim wasPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)
        Dim seconds As Single = -0.02
        If Keyboard.IsKeyDown(Key.LeftShift) Or
            Keyboard.IsKeyDown(Key.RightShift) Then seconds *= 2

        Dim newEnd As TimeSpan = loopItem.End.Add(TimeSpan.FromSeconds(seconds))
        If _MediaItem.MediaLength.HasLength Then newEnd = ToRange(newEnd, _MediaItem.MediaLength.Start, _MediaItem.MediaLength.End)
        loopItem.End = newEnd
        If wasPlaying Then PlayLoop(loopItem)
    End Sub

    Public Property NudgeLoopEndRightCommand As DelegateCommand(Of MediaLoopTiming)

    ''' <summary>
    ''' Disabled once the loop end is at or past the media end.
    ''' </summary>
    Private Function CanNudgeLoopEndRight(loopItem As MediaLoopTiming) As Boolean
        If loopItem Is Nothing Then Return False
        If _MediaItem Is Nothing Then Return False
        If loopItem.End >= _MediaItem.MediaLength.End Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Moves the loop end 0.02 s later, or 0.04 s with Shift: 8.00 s becomes 8.02 s or 8.04 s, kept
    ''' within the media bounds when the media has a length.
    ''' </summary>
    Private Sub NudgeLoopEndRight(loopItem As MediaLoopTiming)
        If loopItem Is Nothing OrElse
        _MediaItem Is Nothing Then Exit Sub
        Dim wasPlaying As Boolean = (Me._TransportStatus = SmoothEditTransportStatusEnum.Playing)
        Dim seconds As Single = 0.02
        If Keyboard.IsKeyDown(Key.LeftShift) Or
            Keyboard.IsKeyDown(Key.RightShift) Then seconds *= 2

        Dim newEnd As TimeSpan = loopItem.End.Add(TimeSpan.FromSeconds(seconds))
        If _MediaItem.MediaLength.HasLength Then newEnd = ToRange(newEnd, _MediaItem.MediaLength.Start, _MediaItem.MediaLength.End)
        loopItem.End = newEnd
        If wasPlaying Then PlayLoop(loopItem)
    End Sub

#End Region

#End Region
    ''' <summary>
    ''' Runs before the grid changes selection. It stores whether the pressed hour was restricted
    ''' (non-zero), and the mouse-up handler uses that as the toggle source. Column display
    ''' positions 0 to 23 are treated as hour indexes. Other columns, and rows that are not
    ''' DayHourRestriction, leave the stored value as it was.
    ''' </summary>
    Private Sub HourRestrictionsCell_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If TypeOf sender Is DataGridCell Then
            With DirectCast(sender, DataGridCell)
                Dim col = .Column
                If col IsNot Nothing Then
                    Dim colIndex = col.DisplayIndex
                    If IsInRange(colIndex, 0, 23) Then
                        Dim dhr = TryCast(.DataContext, DayHourRestriction)
                        If dhr IsNot Nothing Then
                            _HourRestrictionsCellDownValue = (dhr.HourRestrictions(colIndex) <> 0)
                        End If
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Any release over the grid sets IsEdited, even if no hour cell is changed.
    ''' </summary>
    Private Sub HourRestrictionsGrid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) _
        Handles HourRestrictionsGrid.PreviewMouseUp

        IsEdited = True
        ' A release on a column header selects that column in every row, so one click sets the
        ' same hour on all days.
        Dim dgch = TryCast(e?.OriginalSource, System.Windows.Controls.Primitives.DataGridColumnHeader)
        If dgch IsNot Nothing Then
            HourRestrictionsGrid.SelectedCells.Clear()
            For Each dhr In HourRestrictionsGrid.Items
                HourRestrictionsGrid.SelectedCells.Add(New DataGridCellInfo(dhr, dgch.Column))
            Next
        End If

        Dim restrictedState As Integer? = Nothing
        ' A recorded press gives the opposite state: a restricted pressed cell clears every
        ' selected hour to 0, and an unrestricted one sets them all to 1.
        If _HourRestrictionsCellDownValue.HasValue Then restrictedState = If(_HourRestrictionsCellDownValue, 0, 1)
        ' The pressed value is cleared at once, so a later release with no cell press, such as a
        ' header click, cannot reuse it.
        _HourRestrictionsCellDownValue = Nothing
        For Each cellInfo As DataGridCellInfo In HourRestrictionsGrid.SelectedCells
            Dim hrCol = cellInfo.Column.DisplayIndex
            If IsInRange(hrCol, 0, 23) Then
                Dim dhr = TryCast(cellInfo.Item, DayHourRestriction)
                If dhr IsNot Nothing Then
                    ' Determine restricted value using the 'down' cell
                    If Not restrictedState.HasValue Then restrictedState = If(dhr.HourRestrictions(hrCol), 0, 1)
                    ' With no press recorded, the first selected hour cell decides, and the value
                    ' it gives is then used for every remaining cell. For example, if the first
                    ' selected cell holds 1, all selected hours become 0.
                    dhr.HourRestrictions(hrCol) = restrictedState
                End If
            End If
        Next

        ' Clearing leaves no highlighted cells, so the next gesture starts with an empty
        ' selection. The hours' list tells no one of changes: the grid reads it again.
        HourRestrictionsGrid.SelectedCells.Clear()
        HourRestrictionsGrid.Items.Refresh()

    End Sub

    ''' <summary>
    ''' Same setter pattern as the metadata lists: notify when the stored collection is Nothing or a
    ''' different instance.
    ''' </summary>
    Public Property HourRestrictionsPresets As ObservableCollection(Of PresetItem)
        Get
            Return _HourRestrictionsPresets
        End Get
        Set(value As ObservableCollection(Of PresetItem))
            If _HourRestrictionsPresets Is Nothing OrElse
                    Not _HourRestrictionsPresets.Equals(value) Then
                _HourRestrictionsPresets = value
                NotifyPropertyChanged(NameOf(HourRestrictionsPresets))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Apply, Delete and Save all depend on the selection, so each is asked to check CanExecute
    ''' again after a change.
    ''' </summary>
    Public Property SelectedHourRestrictionPreset As PresetItem
        Get
            Return _SelectedHourRestrictionPreset
        End Get
        Set(value As PresetItem)
            If _SelectedHourRestrictionPreset Is Nothing OrElse
                    Not _SelectedHourRestrictionPreset.Equals(value) Then
                _SelectedHourRestrictionPreset = value
                NotifyPropertyChanged(NameOf(SelectedHourRestrictionPreset))
                ApplyHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
                DeleteHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
                SaveHourRestrictionsPresetCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property ApplyHourRestrictionsPresetCommand As DelegateCommand

    Private Function CanExecuteApplyHourRestrictionsPreset() As Boolean
        Return (SelectedHourRestrictionPreset IsNot Nothing)
    End Function

    ''' <summary>
    ''' Does nothing without a selected preset.
    ''' </summary>
    Private Sub ExecuteApplyHourRestrictionsPreset()
        If SelectedHourRestrictionPreset IsNot Nothing Then
            Try
                ' A malformed preset throws here, before any day is changed, and the Catch
                ' ignores it without a message. A JSON "null" gives Nothing and leaves
                ' IsEdited alone. Each day's hours replace the 24 a new DayHourRestriction holds
                ' (by default they would be added after them).
                Dim hrp As List(Of DayHourRestriction) = JsonConvert.DeserializeObject(Of List(Of DayHourRestriction))(SelectedHourRestrictionPreset.PresetSettings,
                                                                                                                      New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
                If hrp IsNot Nothing Then
                    For Each dhr In hrp
                        ' Only days already present in DayHourRestrictions are updated; other days
                        ' in the preset are skipped.
                        If MediaItemScheduling.DayHourRestrictions.ContainsKey(dhr.DayOfWeek) Then
                            ' Always copy restriction value, as this number method doesn't do it automatically, irritatingly.
                            MediaItemScheduling.DayHourRestrictions(dhr.DayOfWeek).SetDayHourRestrictionValue(dhr.GetDayHourRestrictionValue)
                        End If
                    Next
                    ' IsEdited is set and the grid redrawn whenever the preset gives a list, even
                    ' if no day matched.
                    IsEdited = True
                    HourRestrictionsGrid.Items.Refresh()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public ReadOnly Property DeleteHourRestrictionsPresetCommand As DelegateCommand

    Private Function CanExecuteDeleteHourRestrictionsPreset() As Boolean
        Return (SelectedHourRestrictionPreset IsNot Nothing)
    End Function

    ''' <summary>
    ''' The confirmation defaults to No, and only Yes continues. The local list changes only if the
    ''' database delete reports success.
    ''' </summary>
    Private Sub ExecuteDeleteHourRestrictionsPreset()
        If SelectedHourRestrictionPreset IsNot Nothing Then
            If MessageBox.Show(String.Format("Are you sure you want to delete the Preset '{0}'?", SelectedHourRestrictionPreset.PresetName),
                   GetApplicationTitle,
                   MessageBoxButton.YesNo,
                   MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                Exit Sub
            End If

            If MyriadDatabaseCore5.Presets.DeletePreset(MyriadDatabase, Presets.PresetTypeEnum.MediaHourRestrictionsPreset, SelectedHourRestrictionPreset.PresetName, False) Then
                ' The index is taken before removal so the next preset can move into the emptied
                ' slot. Deleting the second of A, B, C selects C.
                Dim index = HourRestrictionsPresets.IndexOf(SelectedHourRestrictionPreset)
                HourRestrictionsPresets.Remove(SelectedHourRestrictionPreset)
                ' When the deleted preset was last in the list, the index is past the end, the
                ' indexer throws, and the Catch leaves the selection as it was.
                Try
                    SelectedHourRestrictionPreset = HourRestrictionsPresets(index)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Public ReadOnly Property SaveHourRestrictionsPresetCommand As DelegateCommand
#End Region
#End Region

End Class

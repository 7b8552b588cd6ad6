' Handles zooming the waveform view and loading a media item into the edit window, along with the
' progress, caption and loading-state properties the window binds to. Each zoom request branches
' on _OpenEditorMode. The NormalWaveFileOnly path hands the work to WaveFormDisplay, while the
' FullEditor path moves the view bounds of _AxEditor.Editor, often through ZoomAudio, which clamps
' the requested sample range. OpenMedia sets IsLoading, reads and normalises the item from the
' database, can write it back when the audio file length differs from the stored length, then
' displays details and clears IsLoading. Because the IsLoading setter re-evaluates every
' DelegateCommand's CanExecute, command availability follows the loading state.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports Prism.Commands
Imports GaldeLio.MyriadAXWrappers5
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Multimedia5
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Imports CsvHelper
Imports Xceed.Wpf.Toolkit

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow

    ''' <summary>
    ''' Dispatches a zoom request to the handler for the current editor mode. A Nothing mode matches
    ''' no Case, so the call does nothing.
    ''' </summary>
    Private Sub ZoomExecute(mode As SmoothEditZoomModeEnum?)
        Select Case mode
            Case SmoothEditZoomModeEnum.ZoomFull
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        ' Without a loaded peak file there is no sample count to zoom to, so full
                        ' zoom is skipped.
                        If WaveFormDisplay.PeakFile IsNot Nothing Then
                            ' BUG 5466
                            '   Cue message at End of file when full zoom used
                            WaveFormDisplay.SetCurrentView(0, WaveFormDisplay.PeakFile.CurrentHeader.AudioNumberSamples, True)
                        End If

                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        'Not needed with Normal Wave Files
                        With _AxEditor.Editor
                            .ZoomFull()
                            ' A focus failure is swallowed so that the zoom already applied still
                            ' stands and no exception reaches the command.
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With

                End Select

            Case SmoothEditZoomModeEnum.ZoomIn
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        WaveFormDisplay.ZoomIn(True)
                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        With _AxEditor.Editor
                            ' Halves the visible width around its centre. For a view of 1000..2000
                            ' the width is 1000 and zoomUnit is 250, giving 1250..1750. Views
                            ' narrower than 5 samples are left unchanged.
                            If .Position.EndView - .Position.StartView >= 5 Then
                                Dim zoomUnit As Integer = .Position.EndView - .Position.StartView
                                ' "/" produces a Double that is rounded back into the Integer with
                                ' banker's rounding, so a width of 10 gives 2.5, which becomes 2.
                                zoomUnit = zoomUnit / 4
                                ZoomAudio(.Position.StartView + zoomUnit, .Position.EndView - zoomUnit)
                            End If
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With
                        ' Called a second time, after the zoom, so the buttons reflect the new
                        ' view.
                        UpdateZoomButtons()
                End Select

            Case SmoothEditZoomModeEnum.ZoomOut
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        WaveFormDisplay.ZoomOut(True)
                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        With _AxEditor.Editor
                            ' The cursor position is captured before zooming out. It is put back
                            ' whenever the editor status afterwards is anything other than Ready.
                            Dim currentPosition = .Position.CurrentPosition
                            .ZoomOut()
                            If _AxEditor.Status <> PSQAudioEditorAx.PSQAudioEditorStatus.Ready Then .Position.CurrentPosition = currentPosition
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With
                End Select

            Case SmoothEditZoomModeEnum.ZoomToSelection
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        WaveFormDisplay.ZoomToSelection(True)
                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        With _AxEditor.Editor
                            ' In the full editor this mode relies on the editor's own ZoomIn, with
                            ' no bounds passed.
                            .ZoomIn()
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With
                End Select

            Case SmoothEditZoomModeEnum.ZoomToSelectionStart
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        WaveFormDisplay.ZoomToSelectionStart(True)
                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        With _AxEditor.Editor
                            ' When the selection start lies outside the view, the view keeps its
                            ' width and is centred on it. With view 1000..2000 and StartSelect
                            ' 5000, the view becomes 4500..5500. These bounds are written
                            ' directly, without the clamping ZoomAudio applies.
                            Dim currentView = .Position.EndView - .Position.StartView
                            If .Position.StartSelect < .Position.StartView Or .Position.StartSelect > .Position.EndView Then
                                'just zoom to the selection
                                .Position.StartView = .Position.StartSelect - (currentView / 2)
                                .Position.EndView = .Position.StartSelect + (currentView / 2)
                            Else
                                'this works OK too
                                currentView = currentView / 4
                                ' When the selection start is inside the view, the width is halved
                                ' around it. With view 1000..2000 and StartSelect 1400,
                                ' currentView becomes 250 and ZoomAudio receives 1150..1650.
                                ZoomAudio(.Position.StartSelect - currentView, .Position.StartSelect + currentView)
                            End If
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With
                End Select

            Case SmoothEditZoomModeEnum.ZoomToSelectionEnd
                Select Case _OpenEditorMode
                    Case EditMediaTypeEnum.NormalWaveFileOnly
                        WaveFormDisplay.ZoomToSelectionEnd(True)
                    Case EditMediaTypeEnum.FullEditor
                        UpdateZoomButtons()
                        With _AxEditor.Editor
                            Dim currentView = .Position.EndView - .Position.StartView
                            Dim newStart As Integer
                            Dim newEnd As Integer
                            ' Mirrors the selection-start case but centres on EndSelect. newStart
                            ' and newEnd are used only in the in-view branch.
                            If .Position.EndSelect < .Position.StartView Or .Position.EndSelect > .Position.EndView Then
                                'just zoom to the selection
                                .Position.StartView = .Position.EndSelect - (currentView / 2)
                                .Position.EndView = .Position.EndSelect + (currentView / 2)
                            Else
                                'this works OK too
                                currentView = currentView / 4
                                newStart = .Position.EndSelect - currentView
                                newEnd = .Position.EndSelect + currentView
                                ZoomAudio(newStart, newEnd)
                            End If
                            Try
                                .Focus()
                            Catch ex As Exception
                            End Try
                        End With
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The two modes take different arguments. WaveFormDisplay gets a start and a length (end minus
    ''' start), while the full editor gets a start and an end sample.
    ''' </summary>
    Private Sub ZoomAudio(startSample As Integer, endSample As Integer)
        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.NormalWaveFileOnly
                WaveFormDisplay.SetCurrentView(startSample, endSample - startSample, True)
            Case EditMediaTypeEnum.FullEditor
                ' Both bounds are passed through ToRange against 0 and the editor's TotalSamples
                ' before zooming.
                startSample = startSample.ToRange(0, _AxEditor.Editor.Position.TotalSamples)
                endSample = endSample.ToRange(0, _AxEditor.Editor.Position.TotalSamples)
                ' A reversed pair collapses to a single point: a request for 600..400 becomes
                ' 600..600.
                If startSample > endSample Then
                    endSample = startSample
                End If
                _AxEditor.Editor.Zoom(startSample, endSample)
        End Select
    End Sub

    Private Sub _Progress_CurrentProgressChangedEvent(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs) _
        Handles _Progress.CurrentProgressChangedEvent

        ' Events with no arguments are ignored.
        If e Is Nothing Then Exit Sub

        ' The progress bar is redrawn only when IsNumberNear says the new value is not near the
        ' last redrawn value within 0.5. _LastProgressPercent changes only on a redraw, so a run
        ' of small steps is measured against the same baseline instead of against each other.
        If IsNumberNear(e.NewValue, _LastProgressPercent, 0.5) = False Then
            _LastProgressPercent = e.NewValue
            Refresh(ProgressProgressBar)
        End If

    End Sub

    Public Property Progress As ProgressClass
        Get
            Return _Progress
        End Get
        Private Set(value As ProgressClass)
            ' When _Progress is Nothing, any assignment is stored and notified, including Nothing
            ' itself.
            If _Progress Is Nothing OrElse _Progress.Equals(value) = False Then
                _Progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Public Property ProgressVisible As Boolean
        Get
            Return _ProgressVisible
        End Get
        Private Set(value As Boolean)
            ' A change in visibility also refreshes the whole SmoothEditForm, not just the
            ' progress bar.
            If _ProgressVisible.Equals(value) = False Then
                _ProgressVisible = value
                NotifyPropertyChanged("ProgressVisible")
                Refresh(SmoothEditForm)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Progress must already be set, because its members are written directly. An empty caption is
    ''' replaced with "Updating".
    ''' </summary>
    Private Sub DisplayProgressBar(progressCaption As String)
        If progressCaption = "" Then
            progressCaption = "Updating"
        End If
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = progressCaption
        ProgressVisible = True
    End Sub

    ''' <summary>
    ''' The bar is hidden before its value and caption are reset, the reverse of the order in
    ''' DisplayProgressBar.
    ''' </summary>
    Private Sub HideProgressBar()
        ProgressVisible = False
        Progress.CurrentActionProgress = 0
        Progress.CurrentActionCaption = ""
    End Sub

    Public Property WindowCaption As String
        Get
            Return _WindowCaption
        End Get
        Set(value As String)
            If _WindowCaption Is Nothing OrElse _WindowCaption.Equals(value) = False Then
                _WindowCaption = value
                NotifyPropertyChanged("WindowCaption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Picks the caption from the item's identity. An item with MediaId 0 and no location gets the
    ''' empty prefix. A positive id gives "id: title", with " - Preview" outside the full editor;
    ''' for id 42 and title News in preview this yields "42: News  - Preview", with two spaces. Any
    ''' other case shows MediaLocation.
    ''' </summary>
    Private Sub UpdateCaption()

        If MediaItem Is Nothing Then Exit Sub

        Dim prefix As String = ""

        With _MediaItem
            If .MediaId = 0 And .MediaLocation = "" Then
                WindowCaption = prefix
            ElseIf .MediaId > 0 Then
                WindowCaption = prefix & $"{ .MediaId.ToString}: {.ItemTitle} {If(_OpenEditorMode <> EditMediaTypeEnum.FullEditor, " - Preview", "")}"
            Else
                WindowCaption = prefix & .MediaLocation
            End If
        End With

    End Sub

    Public Property IsLoading As Boolean
        Get
            Return _IsLoading
        End Get
        Private Set(value As Boolean)
            ' Only a real change notifies. Command refresh is done twice: once through the helper,
            ' then by reflecting over every public property of the window whose type derives from
            ' DelegateCommandBase and raising CanExecuteChanged on each non-Nothing value.
            If _IsLoading.Equals(value) = False Then
                _IsLoading = value
                NotifyPropertyChanged("IsLoading")

                RaiseAllDelegateCommandCanExecutes(Me)
                Dim ic As IList(Of Reflection.PropertyInfo) = New List(Of Reflection.PropertyInfo)(MyBase.GetType().GetProperties())
                For Each pi In ic
                    If pi.PropertyType.IsSubclassOf(GetType(DelegateCommandBase)) Then
                        Dim delegateCommand = CType(pi.GetValue(Me, Nothing), DelegateCommandBase)
                        If delegateCommand IsNot Nothing Then
                            delegateCommand.RaiseCanExecuteChanged()
                        End If
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the field directly, so it reflects the loading state at the moment it is queried.
    ''' </summary>
    Private Function IsNotLoading() As Boolean
        Return Not _IsLoading
    End Function

    ''' <summary>
    ''' Returns False, with IsLoading reset, when the id is invalid or the item cannot be read;
    ''' otherwise it returns True. Categories are read and details cleared before the id is
    ''' validated, so a failed open still leaves the window cleared.
    ''' </summary>
    Public Function OpenMedia(editMediaId As Integer, openAudio As EditMediaTypeEnum, showBeforeWaveDisplay As Boolean) As Boolean
        EnterMethod()

        IsLoading = True

        ReadAllCategories()

        ' NoPrompt is always included, and CoverEditor is added unless the full editor is being
        ' opened. IIf yields 0 in that case.
        ClearDetails(DetailsFlagsEnum.NoPrompt Or IIf(openAudio <> EditMediaTypeEnum.FullEditor, DetailsFlagsEnum.CoverEditor, 0))
        UpdateCaption()

        If _MyriadDatabase.Media.IsMediaIdValid(editMediaId) = False Then
            IsLoading = False
            ExitMethod("Invalid media Id")
            Return False
        End If

        ' The wait cursor lasts until the Using block ends, which includes the early Return when
        ' the read fails.
        Using New GaldeLio.Common5.WaitCursor
            Dim mi As MediaItem = _MyriadDatabase.Media.ReadItem(editMediaId, MediaItem.AdditionalInfoEnum.All, False, True)
            If mi Is Nothing Then
                IsLoading = False
                ExitMethod("Failed to read a media Item")
                Return False
            End If


            If mi.ItemScheduling Is Nothing Then
                mi.ItemScheduling = New Dictionary(Of Integer, MediaItemScheduling)
            End If

            ' An item with no scheduling entries gets one keyed 0. Its SchedulingInhibited value
            ' is the inverse of the database setting for new items. The first entry then becomes
            ' the window's MediaItemScheduling.
            If mi.ItemScheduling.Count = 0 Then
                mi.ItemScheduling.Add(0, New MediaItemScheduling(0) With {.SchedulingInhibited = Not MyriadDatabase.DatabaseSettings.Media.SetNewItemsToAllowedToSchedule})
            End If

            Me.MediaItemScheduling = mi.ItemScheduling.Values.FirstOrDefault


            mi.IngestCategoryName = ""
            MediaItem = mi

            With _MediaItem
                ' For strings, "> """ is true for any non-empty location.
                If .MediaLocation > "" Then
                    SetTemporaryFileAttribute(.MediaLocation)
                End If

                .CreateMarkersFromTiming()

                ' A negative stored length is handled as an item whose audio has to be set up. The
                ' item is set to Audio, given a Guid if it has none, takes its type, sweeper flag
                ' and colours from the media range for its id, and gets a fresh audio format and
                ' filename. Its length is then reset to zero.
                If .TotalLength < TimeSpan.Zero Then
                    .ContentType = MediaItem.ContentTypesEnum.Audio
                    If .Guid.Equals(System.Guid.Empty) Then
                        .Guid = System.Guid.NewGuid
                    End If

                    Dim mr = _MyriadDatabase.Media.ReadMediaRangeForId(.MediaId)
                    If mr IsNot Nothing Then
                        .ItemType = mr.ItemType
                        .IsSweeper = mr.IsSweeper
                        If mr.Settings.BackColor.HasValue Then .BackColor = mr.Settings.BackColor.Value
                        If mr.Settings.TextColor.HasValue Then .TextColor = mr.Settings.TextColor.Value
                    End If


                    .AudioFormat = _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.GetCopy
                    .MediaLocation = _MyriadDatabase.Media.GetItemFilename(editMediaId, .AudioFormat.FormatType)
                    .TotalLength = TimeSpan.Zero
                End If

                If .AudioFormat Is Nothing Then
                    .AudioFormat = _MyriadDatabase.DatabaseSettings.Media.NewAudioFormat.GetCopy
                End If

                ' The stored length is kept so it can be compared with the length read from the
                ' audio file.
                Dim prevLength = .TotalLength
                Select Case .ContentType

                    Case MediaItem.ContentTypesEnum.Audio
                        .TotalLength = Multimedia5Shared.ReadAudioFileLength(.MediaLocation)

                End Select
                ' If the old length was zero and the file read gives a negative length, the length
                ' stays at zero, so the mismatch branch below can still run.
                If prevLength = TimeSpan.Zero And .TotalLength < TimeSpan.Zero Then
                    .TotalLength = TimeSpan.Zero
                End If

                ' When both lengths are non-negative and differ by more than 0.05 seconds, the
                ' markers that sat at the old end are moved and the item is saved. Example: stored
                ' 180 s, file 182.5 s, MediaLength.End 180 s, so the end becomes 182.5 s and the
                ' Extro becomes 182.5..182.5. An end at 170 s would stay where it is.
                If prevLength >= TimeSpan.Zero And .TotalLength >= TimeSpan.Zero Then

                    If IsTimeNear(prevLength, .TotalLength, 0.05) = False Then

                        Append("Updating Cart header due to length mismatch", DebugMode.Maximum, DebugIndent.None)
                        If .MediaLength.End >= prevLength - TimeSpan.FromSeconds(0.05) Or .MediaLength.End.TotalSeconds <= 0.05 Then
                            .MediaLength.End = .TotalLength
                        End If
                        If .Extro.Start >= prevLength - TimeSpan.FromSeconds(0.05) Or .Extro.Start.TotalSeconds <= 0.05 Then
                            .Extro.SetStartAndEnd(.MediaLength.End, .MediaLength.End)
                        End If
                        ' An empty title is filled in before the write.
                        If .ItemTitle = "" Then .ItemTitle = NEW_MEDIA_STRING
                        Dim flags = MyriadDatabaseCore5.MyriadMedia.WriteMediaItemFlags.SmoothEdit Or MyriadDatabaseCore5.MyriadMedia.WriteMediaItemFlags.IgnoreNegativeLogTime
                        _MyriadDatabase.Media.WriteItem(_MediaItem, CType(0, MediaItem.AdditionalInfoEnum), flags)

                    End If
                Else
                    ' A negative length on either side resets the playable range to the whole
                    ' length, clears loops and zeroes the hook.
                    .MediaLength.SetStartAndEnd(TimeSpan.Zero, .TotalLength)
                    .Loops.Clear()
                    .Hook.SetStartAndEnd(TimeSpan.Zero, TimeSpan.Zero)
                End If

                ' When requested, the window is shown before the details and waveform are
                ' displayed.
                If showBeforeWaveDisplay Then
                    Me.Show()
                    ItemTitleTextBox.Focus()
                End If
                DisplayDetails(openAudio)
            End With
            HideProgressBar()
            ' Queued on the dispatcher rather than run inline, so it runs after OpenMedia has
            ' returned and IsLoading is False.
            Me.Dispatcher.BeginInvoke(
                Sub()
                    NextMediaItemCommand.RaiseCanExecuteChanged()
                    PreviousMediaItemCommand.RaiseCanExecuteChanged()
                    ClearEdits()
                End Sub)

        End Using

        IsLoading = False
        ExitMethod()
        Return True

    End Function

    Public Property SaveCloseCommand As DelegateCommand
        Get
            Return _SaveCloseCommand
        End Get
        Set(value As DelegateCommand)
            _SaveCloseCommand = value
        End Set
    End Property

    ''' <summary>
    ''' The window closes only when the save reports success; a failed save leaves it open.
    ''' </summary>
    Private Sub SaveAndClose()
        If SaveMediaItem() Then
            CloseMe(False)
        End If
    End Sub

    Public Property SaveMediaItemCommand As DelegateCommand
        Get
            Return _SaveMediaItemCommand
        End Get
        Set(value As DelegateCommand)
            _SaveMediaItemCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Saving is refused while loading. Otherwise it is allowed only when _IsEdited is set.
    ''' </summary>
    Private Function CanSaveMediaItem() As Boolean
        If _IsLoading = True Then Return False

        Return _IsEdited

    End Function

End Class

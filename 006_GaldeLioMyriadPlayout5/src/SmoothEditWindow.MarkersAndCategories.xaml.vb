' Handles the edit window's side of timing editing, marker drawing and category choice. Timing
' editor controls raise play, replay and set events. The set handler reads a point or selection
' from the ActiveX audio editor, or from the media player and waveform display. It writes that
' into the sender's timing and then calls UpdateMarker to redraw that one marker. UpdateMarkers
' redraws every marker from the media item; both paths honour InhibitUpdatingMarkers and raise
' _EditorMarkersBeingUpdated while they work. Categories flow from the database into
' AllCategories, are filtered and cached per item type by AvailableCategories, and are applied
' through FirstCategoryNumber.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows.Threading
Imports GaldeLio.MyriadAXWrappers5.PSQAudioEditorAx
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.MediaTimingEditorControl
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WpfRibbon
Imports Prism.Commands
Imports GaldeLio.MyriadMediaEngineCore5.TranslatableItem
Imports AxPSqAUDIOEDITOR2Lib
Imports PSqAUDIOEDITOR2Lib
Imports GaldeLio.Common5

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Bound selection of the timing editor. The setter raises a change notification only when the
    ''' stored editor differs; while none is stored, any value, including Nothing, is assigned and
    ''' notified.
    ''' </summary>
    Public Property SelectedTimingEditor As MyriadPlayoutCore5.MediaTimingEditor
        Get
            Return _SelectedTimingEditor
        End Get
        Set(value As MyriadPlayoutCore5.MediaTimingEditor)
            If IsNothing(_SelectedTimingEditor) OrElse Not _SelectedTimingEditor.Equals(value) Then
                _SelectedTimingEditor = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property


#Region "timing control events"

    ''' <summary>
    ''' Auditions a timing point. It is ignored while the transport runs forward; otherwise it
    ''' switches to audition mode, seeks to the point named by the sender's TimingParam and starts
    ''' playback unless the transport is in reverse.
    ''' </summary>
    Private Sub MediaTimingEditorControl_PlayTimingEvent(sender As MyriadPlayoutCore5.MediaTimingEditorControl, e As EventArgs)
        If IsNothing(sender) Then
            Return
        End If

        If TransportStatus = SmoothEditTransportStatusEnum.Forward Then
            Return
        End If

        PlayMode = MyriadAXWrappers5.PSQAudioEditorAx.PlayModeEnum.Audition
        Select Case sender.TimingParam
            Case MyriadPlayoutCore5.TimingParamEnum.middle
                With sender.MediaTiming.Timing
                    SeekToPosition(.Middle)
                End With

            Case MyriadPlayoutCore5.TimingParamEnum.end
                With sender.MediaTiming.Timing
                    SeekToPosition(.End)
                End With

            ' Start, and any other parameter such as length, seeks to the timing's start.
            Case Else
                With sender.MediaTiming.Timing
                    SeekToPosition(.Start)
                End With
        End Select

        ' In reverse only the seek is done and PlayPauseToggle is not called, so the reverse
        ' transport is left as it is.
        If TransportStatus <> SmoothEditTransportStatusEnum.Reverse Then
            PlayPauseToggle()
        End If

    End Sub


    ''' <summary>
    ''' Counterpart of the play handler that acts only while the transport is in reverse, applying
    ''' the same audition mode and the same seek chosen by TimingParam.
    ''' </summary>
    Private Sub MediaTimingEditorControl_ReplayTimingEvent(sender As MyriadPlayoutCore5.MediaTimingEditorControl, e As EventArgs)
        If IsNothing(sender) Then
            Return
        End If

        If TransportStatus <> SmoothEditTransportStatusEnum.Reverse Then
            Return
        End If

        PlayMode = MyriadAXWrappers5.PSQAudioEditorAx.PlayModeEnum.Audition
        Select Case sender.TimingParam
            Case MyriadPlayoutCore5.TimingParamEnum.middle
                With sender.MediaTiming.Timing
                    SeekToPosition(.Middle)
                End With

            Case MyriadPlayoutCore5.TimingParamEnum.end
                With sender.MediaTiming.Timing
                    SeekToPosition(.End)
                End With

            Case Else
                With sender.MediaTiming.Timing
                    SeekToPosition(.Start)
                End With
        End Select

        If TransportStatus <> SmoothEditTransportStatusEnum.Reverse Then
            PlayPauseToggle()
        End If

    End Sub


    ''' <summary>
    ''' Captures the editor's current position or selection and stores it in the sender's timing
    ''' point. It then refreshes the matching marker and queues a redraw of the sender's display.
    ''' </summary>
    Private Sub MediaTimingEditorControl_SetTimingEvent(sender As MyriadPlayoutCore5.MediaTimingEditorControl, e As EventArgs)
        If IsNothing(sender) Then
            Return
        End If

        ' All three stay TimeSpan.Zero when no branch below assigns them, as happens when the
        ' player is idle in the translatable path.
        Dim EditorStartSampleTime, EditorEndSampleTime, EditorCurrentTime As TimeSpan
        With Me

            'Me may be disposed afterwards
            If ._OpenEditorMode = EditMediaTypeEnum.NonTranslatable Then
                With ._AxEditor.Editor
                    ' Reverse play or no selection collapses start, end and current to the
                    ' playhead; otherwise the selected sample range is converted to times.
                    If _TransportStatus = SmoothEditTransportStatusEnum.Reverse Or Not .Position.Selected Then
                        EditorCurrentTime = _AxEditor.GetCurrentPosition()
                        EditorStartSampleTime = EditorCurrentTime
                        EditorEndSampleTime = EditorCurrentTime
                    Else
                        EditorStartSampleTime = _AxEditor.GetTimeFromSamples(.Position.StartSelect)
                        EditorEndSampleTime = _AxEditor.GetTimeFromSamples(.Position.EndSelect)
                        EditorCurrentTime = _AxEditor.GetCurrentPosition()
                    End If

                End With


            Else ' .OpenEditorMode = EditMediaTypeEnum.Translatable
                With ._Player
                    ' Nothing is captured while the player is idle, so a set action then writes
                    ' zero times.
                    If .State.Status <> MediaPlayerState.StatusEnum.Idle Then
                        ' Here start and end come from the waveform highlight (no status is 4096); outside Translatable,
                        ' start, end and current all take the actual played time instead.
                        If _OpenEditorMode = EditMediaTypeEnum.Translatable And Not CInt(.State.Status) = 4096 Then
                            With WaveFormDisplay
                                EditorStartSampleTime = ModGeneral.Max(.HighlightStartTime, TimeSpan.Zero)
                                ' Without a media selection the highlight is treated as a point,
                                ' so end equals start.
                                If _HasMediaSelection Then
                                    EditorEndSampleTime = ModGeneral.Max((.HighlightStartTime + .HighlightLength), TimeSpan.Zero)
                                Else
                                    EditorEndSampleTime = EditorStartSampleTime
                                End If
                            End With
                            EditorCurrentTime = ModGeneral.Max(.State.PlayedTimeActual, TimeSpan.Zero)
                        Else
                            EditorStartSampleTime = ModGeneral.Max(.State.PlayedTimeActual, TimeSpan.Zero)
                            EditorEndSampleTime = ModGeneral.Max(.State.PlayedTimeActual, TimeSpan.Zero)
                            EditorCurrentTime = ModGeneral.Max(.State.PlayedTimeActual, TimeSpan.Zero)
                        End If
                    End If
                End With
            End If


            With sender.MediaTiming.Timing
                ' Start and middle take the current position. When OverallMediaLength is set, the
                ' value goes through ModGeneral.ToRange with its Start and End as the bounds.
                Select Case sender.TimingParam
                    Case MyriadPlayoutCore5.TimingParamEnum.start
                        If IsNothing(sender.MediaTiming.OverallMediaLength) Then
                            .Start = EditorCurrentTime
                        Else
                            .Start = ModGeneral.ToRange(EditorCurrentTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                        End If
                    Case MyriadPlayoutCore5.TimingParamEnum.middle
                        If IsNothing(sender.MediaTiming.OverallMediaLength) Then
                            .Middle = EditorCurrentTime
                        Else
                            .Middle = ModGeneral.ToRange(EditorCurrentTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                        End If
                    ' Length and end use the captured start and end rather than the current
                    ' position.
                    Case MyriadPlayoutCore5.TimingParamEnum.length, MyriadPlayoutCore5.TimingParamEnum.end
                        If Not IsNothing(sender.MediaTiming.OverallMediaLength) Then
                            EditorStartSampleTime = ModGeneral.ToRange(EditorStartSampleTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                            EditorEndSampleTime = ModGeneral.ToRange(EditorEndSampleTime, sender.MediaTiming.OverallMediaLength.Start, sender.MediaTiming.OverallMediaLength.End)
                        End If
                        ' A real range sets both ends together: a selection from 2s to 5s gives
                        ' SetStartAndEnd(2s, 5s) for either parameter. A point moves only one end:
                        ' with the playhead at 7s, length sets Start to 7s and end sets End to 7s.
                        If EditorEndSampleTime <> EditorStartSampleTime Then
                            .SetStartAndEnd(EditorStartSampleTime, EditorEndSampleTime)
                        Else
                            Select Case sender.TimingParam
                                Case MyriadPlayoutCore5.TimingParamEnum.length
                                    .Start = EditorStartSampleTime
                                Case MyriadPlayoutCore5.TimingParamEnum.end
                                    .End = EditorEndSampleTime
                            End Select
                        End If
                End Select
            End With

            ' The intro's middle point has its own introMid marker, so that marker is redrawn
            ' instead of the intro marker. This path returns before the display redraw below is
            ' queued.
            If sender.MediaTiming.TimingType = MediaItemTimingPointsEnum.intro And sender.TimingParam = TimingParamEnum.middle Then
                UpdateMarker(MediaItemTimingPointsEnum.introMid)
                Return
            Else
                UpdateMarker(sender.MediaTiming.TimingType)
            End If

            ' BeginInvoke queues the refresh on the window's dispatcher, so it runs after this
            ' handler and the marker update have finished.
            .Dispatcher.BeginInvoke(Sub()
                                        sender.MediaTiming.UpdateDisplay()
                                    End Sub)

        End With

    End Sub

#End Region

#Region "marker stuff"

    ''' <summary>
    ''' When True, UpdateMarker and UpdateMarkers return at once without touching any marker.
    ''' Setting it to the value it already has raises no notification.
    ''' </summary>
    Public Property InhibitUpdatingMarkers As Boolean
        Get
            Return _InhibitUpdatingMarkers
        End Get
        Set(value As Boolean)
            If Not _InhibitUpdatingMarkers.Equals(value) Then
                _InhibitUpdatingMarkers = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Redraws the single marker for one timing point from the current _MediaItem values. In
    ''' non-translatable mode it positions the ActiveX editor's marker, creating it first when
    ''' SetToMarker returns 0; every other mode just refreshes the waveform display.
    ''' </summary>
    Private Sub UpdateMarker(ByVal timingType As MediaItemTimingPointsEnum)
        DebugInfo()

        If _InhibitUpdatingMarkers Then
            DebugInfo("update inhibited")

            Return
        End If

        ' Skips the timing point the editor itself is reporting, so a change coming from an editor
        ' marker is not written back to that same marker.
        If _EditorUpdatingTiming = timingType Then
            DebugInfo("editor marker is updating that item")
            Return
        End If

        _EditorMarkersBeingUpdated = True

        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.NonTranslatable
                With _AxEditor
                    Select Case timingType
                        Case MediaItemTimingPointsEnum.intro
                            ' SetToMarker makes the marker current, and a result of 0 leads to
                            ' AddMarker. SetCurrentMarkerTo then positions whichever marker is
                            ' current.
                            If .SetToMarker(MediaItemTimingPointsEnum.intro) = 0 Then
                                .AddMarker("Intro", MediaItemTimingPointsEnum.intro, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.IntroWinforms))
                            End If
                            With _MediaItem
                                _AxEditor.SetCurrentMarkerTo(.Intro.Start, .Intro.Length)
                            End With
                        Case MediaItemTimingPointsEnum.introMid
                            If _AxEditor.SetToMarker(MediaItemTimingPointsEnum.introMid) = 0 Then
                                _AxEditor.AddMarker("IntroMid", MediaItemTimingPointsEnum.introMid, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.IntroMidWinforms))
                            End If
                            With _MediaItem
                                ' IntroMid and extro are point markers, so their length is zero.
                                _AxEditor.SetCurrentMarkerTo(.Intro.Middle, TimeSpan.Zero)
                            End With
                        Case MediaItemTimingPointsEnum.extro
                            If .SetToMarker(MediaItemTimingPointsEnum.extro) = 0 Then
                                .AddMarker("Extro", MediaItemTimingPointsEnum.extro, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.ExtroWinforms))
                            End If
                            With _MediaItem
                                _AxEditor.SetCurrentMarkerTo(.Extro.Start, TimeSpan.Zero)
                            End With
                        Case MediaItemTimingPointsEnum.hook
                            ' A hook with no length has its marker removed instead of drawn.
                            If _MediaItem.Hook.HasLength Then
                                If .SetToMarker(MediaItemTimingPointsEnum.hook) = 0 Then
                                    .AddMarker("Hook", MediaItemTimingPointsEnum.hook, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.HookWinforms))
                                End If
                                With _MediaItem
                                    _AxEditor.SetCurrentMarkerTo(.Hook.Start, .Hook.Length)
                                End With
                            Else
                                _AxEditor.DeleteMarker(MediaItemTimingPointsEnum.hook)
                            End If
                        ' Timing types 1000 to 1999 address loops by index: 1003 means Loops(3)
                        ' and is drawn only when Loops holds at least four entries. Out-of-range
                        ' indexes change nothing.
                        Case 1000 To 1999
                            Dim LoopIndex As Integer = timingType - 1000
                            If _MediaItem.Loops.Count > 0 And LoopIndex <= _MediaItem.Loops.Count - 1 Then
                                If .SetToMarker(timingType) = 0 Then
                                    .AddMarker("Loop", timingType, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.LoopInfoWinforms))
                                End If
                                With _MediaItem.Loops(LoopIndex)
                                    _AxEditor.SetCurrentMarkerTo(.Start, .Length, .Caption)
                                End With
                            End If
                        Case Else
                    End Select

                End With

            Case Else
                ' Other editor modes draw markers in the waveform display, which is refreshed as a
                ' whole.
                WaveFormDisplay.UpdateDisplay(True)
        End Select
        _EditorMarkersBeingUpdated = False

        DebugInfo()
    End Sub

    ''' <summary>
    ''' Rebuilds every marker from _MediaItem in one pass: intro, intro middle, extro, hook and one
    ''' marker per loop. It then removes loop markers left over from a longer loop list. Unlike
    ''' UpdateMarker, it has no per-timing-point skip.
    ''' </summary>
    Private Sub UpdateMarkers()
        DebugInfo()

        If _InhibitUpdatingMarkers Then
            DebugInfo("update inhibited")
            Return
        End If

        _EditorMarkersBeingUpdated = True

        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.NonTranslatable
                With _AxEditor
                    ' An item with no length has all of its markers removed.
                    If _MediaItem.TotalLength <= TimeSpan.Zero Then
                        With .Editor.Markers
                            ' Each pass selects the last marker by setting Num to Count and
                            ' deletes it, until none remain.
                            While .Count <> 0
                                .Num = .Count
                                .Delete()
                            End While

                        End With
                    Else

                        'intro section markers
                        If .SetToMarker(MediaItemTimingPointsEnum.intro) = 0 Then
                            .AddMarker("Intro", MediaItemTimingPointsEnum.intro, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.IntroWinforms))
                        End If
                        With _MediaItem
                            _AxEditor.SetCurrentMarkerTo(.Intro.Start, .Intro.Length)
                        End With

                        If .SetToMarker(MediaItemTimingPointsEnum.introMid) = 0 Then
                            .AddMarker("IntroMid", MediaItemTimingPointsEnum.introMid, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.IntroMidWinforms))
                        End If
                        With _MediaItem
                            _AxEditor.SetCurrentMarkerTo(.Intro.Middle, TimeSpan.Zero)
                        End With

                        'extro marker
                        If .SetToMarker(MediaItemTimingPointsEnum.extro) = 0 Then
                            .AddMarker("Extro", MediaItemTimingPointsEnum.extro, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.ExtroWinforms))
                        End If
                        With _MediaItem
                            _AxEditor.SetCurrentMarkerTo(.Extro.Start, TimeSpan.Zero)
                        End With

                        'hook section markers
                        If _MediaItem.Hook.HasLength Then
                            If .SetToMarker(MediaItemTimingPointsEnum.hook) = 0 Then
                                .AddMarker("Hook", MediaItemTimingPointsEnum.hook, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.HookWinforms))
                            End If
                            With _MediaItem
                                _AxEditor.SetCurrentMarkerTo(.Hook.Start, .Hook.Length)
                            End With
                        Else
                            .DeleteMarker(MediaItemTimingPointsEnum.hook)
                        End If

                        'loops triggers
                        For LoopIndex = 0 To _MediaItem.Loops.Count - 1
                            ' Loop markers are numbered 1000 plus their index, matching the 1000
                            ' to 1999 range handled by UpdateMarker.
                            Dim TimingPoint As Integer = 1000 + LoopIndex
                            If .SetToMarker(TimingPoint) = 0 Then
                                .AddMarker("Loop", TimingPoint, System.Drawing.ColorTranslator.ToOle(MyriadTimingColors.LoopInfoWinforms))
                            End If
                            With _MediaItem.Loops(LoopIndex)
                                _AxEditor.SetCurrentMarkerTo(.Start, .Length, .Caption)
                            End With
                        Next

                        ' Deletes stale loop markers upward from the first unused number and stops
                        ' at the first one DeleteMarker cannot remove. With three loops, 1003,
                        ' 1004 and so on are deleted until one is absent, which relies on loop
                        ' markers being numbered without gaps.
                        For MarkerNumber As Integer = 1000 + _MediaItem.Loops.Count To 1999
                            If Not .DeleteMarker(MarkerNumber) Then
                                Exit For
                            End If
                        Next

                    End If
                End With

            Case Else
                WaveFormDisplay.UpdateDisplay(True)
        End Select
        _EditorMarkersBeingUpdated = False

        DebugInfo()
    End Sub


#End Region


#Region "Content type selection"


    ''' <summary>
    ''' Command bound to the content type choices; its parameter is nullable and
    ''' CanExecuteSelectContentType always allows it.
    ''' </summary>
    Public ReadOnly Property SelectContentTypeCommand As DelegateCommand(Of MediaItem.ContentTypesEnum?)
        Get
            Return _SelectContentTypeCommand
        End Get
    End Property

    Private Function CanExecuteSelectContentType(ByVal newContentType As MediaItem.ContentTypesEnum?) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Changes the item's content type. Nothing means Spot, and an unchanged value does nothing.
    ''' Leaving Spot is refused with a message while audio is present.
    ''' </summary>
    Private Sub ExecuteSelectContentType(ByVal newContentType As MediaItem.ContentTypesEnum?)
        If IsNothing(MediaItem) Then

            Return
        End If

        If Not newContentType.HasValue Then
            newContentType = MediaItem.ContentTypesEnum.Spot
        End If

        With MediaItem
            If .ContentType = newContentType Then

                Return
            End If

            ' AndAlso binds tighter than OrElse, so audio counts as present when the
            ' non-translatable editor reports a positive total length, or when the translatable
            ' player's state has content.
            If .ContentType = MediaItem.ContentTypesEnum.Spot Then

                'what if editor is formatted, but nbt?
                If OpenEditorMode = EditMediaTypeEnum.NonTranslatable AndAlso _AxEditor.GetTotalLength() > TimeSpan.Zero _
                        OrElse OpenEditorMode = EditMediaTypeEnum.Translatable AndAlso _Player?.State IsNot Nothing AndAlso _Player.State.HasContent Then

                    MessageBox.Show("You cannot change the content type if audio has been added, you will need to delete the audio and resave before trying again.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
            End If

            .ContentType = newContentType
        End With
    End Sub

    ''' <summary>
    ''' Builds a new list on each read, in enum order, holding the Spot, LiveSpot, ReferralSpot,
    ''' PromoSpot and RecordedInsert values; any other content type is left out.
    ''' </summary>
    Public ReadOnly Property AvailableContentTypes As List(Of EnumerationExtension.EnumerationMember)
        Get
            Dim members As New List(Of EnumerationExtension.EnumerationMember)
            For Each ct As MediaItem.ContentTypesEnum In System.Enum.GetValues(GetType(MediaItem.ContentTypesEnum))
                Select Case ct
                    Case MediaItem.ContentTypesEnum.Spot
                        members.Add(New EnumerationExtension.EnumerationMember(ct
                                                          ))

                    Case MediaItem.ContentTypesEnum.LiveSpot, MediaItem.ContentTypesEnum.ReferralSpot, MediaItem.ContentTypesEnum.PromoSpot
                        members.Add(New EnumerationExtension.EnumerationMember(ct
                                                          ))
                    Case MediaItem.ContentTypesEnum.RecordedInsert
                        members.Add(New EnumerationExtension.EnumerationMember(ct
                                                          ))
                End Select
            Next
            Return members
        End Get
    End Property


    ''' <summary>
    ''' Assigns through the AllCategories setter, so reading new categories also clears the
    ''' per-item-type cache.
    ''' </summary>
    Private Sub ReadAllCategories()
        'read all categories
        AllCategories = _MyriadDatabase.ReadStationAttributes(0, -1, AttributeTypeInfo.AttributesTypeEnum.Category, False)
    End Sub

    Public Property AllCategories As ObservableCollection(Of StationAttribute)
        Get
            Return _AllCategories
        End Get
        Set(value As ObservableCollection(Of StationAttribute))
            If _AllCategories Is Nothing OrElse Not _AllCategories.Equals(value) Then
                _AllCategories = value

                NotifyPropertyChanged()

                _CategoriesByItemType.Clear() 'new content, so clear the cache
                ' AvailableCategories is computed, so its bindings are told to read it again.
                NotifyPropertyChanged(NameOf(AvailableCategories))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Categories offered for the item's ItemType: the matching entries with AttributeNumber above
    ''' 0, ordered by number, preceded by a "&lt;None/held&gt;" entry numbered 0. Each list is built
    ''' once per ItemType, and the same collection is returned afterwards until AllCategories
    ''' changes.
    ''' </summary>
    Public ReadOnly Property AvailableCategories As ObservableCollection(Of StationAttribute)
        Get

            If IsNothing(_MediaItem) Then

                Return Nothing
            End If

            Dim retval As New ObservableCollection(Of StationAttribute)

            'look in cache
            If _CategoriesByItemType.ContainsKey(_MediaItem.ItemType) Then
                ' A cached list is returned as it is, without reading _AllCategories again.
                retval = _CategoriesByItemType.Item(_MediaItem.ItemType)
            Else

                'if we don't yet have categories.
                If IsNothing(_AllCategories) Then
                    Return Nothing 'if null, should be a result of db being loaded
                End If

                'start by finding the ones that match the item type
                'skip the 0 attribute - that's handled difrently.
                retval = New ObservableCollection(Of StationAttribute)(
                    From c As StationAttribute
                    In _AllCategories
                    Where c.ItemType = _MediaItem.ItemType _
                        And c.AttributeNumber > 0
                    Order By c.AttributeNumber)

                'insert none element for null case
                Dim nullAttribute As StationAttribute = New StationAttribute(0, _MediaItem.ItemType, AttributeTypeInfo.AttributesTypeEnum.Category, 0, "<None/held>")

                retval.Insert(0, nullAttribute)

                'save in cache
                _CategoriesByItemType.Add(_MediaItem.ItemType, retval)
            End If

            ' Reading this list has a side effect. Outside loading, a first category missing from
            ' the list is reset to 0, and through the setter that also marks the window as edited.
            ' For example, category 7 with no category 7 for this item type becomes 0.
            If Not IsLoading AndAlso Not retval.Any(Function(c) c.AttributeNumber = FirstCategoryNumber) Then
                FirstCategoryNumber = 0
            End If

            Return retval

        End Get
    End Property

    ''' <summary>
    ''' The item's first category, read through GetFirstAttribute and written through
    ''' SetFirstAttribute for the category type. It reads as 0 when there is no item or the item has
    ''' no attributes, matching the "&lt;None/held&gt;" entry.
    ''' </summary>
    Public Property FirstCategoryNumber As Integer
        Get

            If _MediaItem?.Attributes Is Nothing OrElse _MediaItem.Attributes.Count = 0 Then
                Return 0
            End If
            Return _MediaItem.GetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category)
        End Get
        Set(value As Integer)
            If IsNothing(_MediaItem) Then

                Return
            End If

            ' The setter writes and notifies even when the value is unchanged, and every write
            ' marks the window as edited.
            _MediaItem.SetFirstAttribute(0, AttributeTypeInfo.AttributesTypeEnum.Category, value)
            NotifyPropertyChanged()

            IsEdited = True
        End Set
    End Property


#End Region

#Region "Relationship Viewer"

    ''' <summary>
    ''' related items view model
    ''' </summary>
    Public Property RelatedMediaItemsViewModel As MediaItemsViewModel
        Get
            Return _RelatedMediaItemsViewModel
        End Get
        Private Set(value As MediaItemsViewModel)
            ' Notifies only when the view model changes; while none is stored, any value is
            ' assigned. The setter is private, so only this window replaces it.
            If IsNothing(_RelatedMediaItemsViewModel) OrElse Not _RelatedMediaItemsViewModel.Equals(value) Then
                _RelatedMediaItemsViewModel = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

#End Region


End Class

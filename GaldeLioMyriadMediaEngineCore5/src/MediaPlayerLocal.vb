Imports System.Threading
Imports GaldeLio.Smx5
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' A player on this computer's audio device: an SmxPlayer opened on the player's output (or the
''' preview output in preview mode) and SMX channel pair. It plays one item or a list, one entry
''' after the other; a Pause entry leaves the next entry cued. While playing it follows its
''' position ten times a second to run the volume changes and position notifications.
''' </summary>
Public Class MediaPlayerLocal
    Inherits MediaPlayerBase
    Implements IDisposable

    ''' <summary>
    ''' Sent when an item has been cued: the item and its length.
    ''' </summary>
    <DataContract>
    Public Class ItemCuedEventClass
        <DataMember> Public Property PlayerReference As Integer
        <DataMember> Public Property MediaItem As MediaItem
        <DataMember> Public Property Duration As TimeSpan
    End Class

    Public Event ItemCuedEvent(sender As MediaPlayerLocal, item As ItemCuedEventClass)

    ''' <summary>
    ''' Raised when an entry has been played, for the engine's play log.
    ''' </summary>
    Friend Event ItemPlayedEvent(sender As MediaPlayerLocal, log As PlayLogItem)

    ''' <summary>
    ''' Guards the list, the entry index, the volume changes, the notifications and the State
    ''' changes. It is shared by public calls, the position timer and the end-of-audio task, so each
    ''' of them changes these only while holding it.
    ''' </summary>
    Private ReadOnly _Lock As New Object
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive AudioEndReached, LoopStarted and
    ''' LoopEnded. The one SmxPlayer is reused for every entry: OpenEntry closes it and opens it
    ''' again on the next file.
    ''' </summary>
    Private WithEvents _Smx As SmxPlayer
    ''' <summary>
    ''' The interval is in milliseconds, so Elapsed fires every 100 ms on a thread-pool thread while
    ''' the timer runs. Play starts the timer, and pause, close and end of audio stop it.
    ''' </summary>
    Private WithEvents _PositionTimer As New Timers.Timer(100)
    Private ReadOnly _Device As SmxDeviceInfo
    Private ReadOnly _PreviewDevice As SmxDeviceInfo
    Private ReadOnly _Channels As SmxTypes.SmxChannelsEnum

    ''' <summary>
    ''' Starts as an empty list and is replaced by CueEntries. The list given to CueList is held as
    ''' the same object, not copied, so ListClearItems removes entries from that object.
    ''' </summary>
    Private _List As New MediaList
    ''' <summary>
    ''' Index in _List of the entry opened. It is set only after OpenEntry succeeds, so after a
    ''' failed open it still points at the previous entry.
    ''' </summary>
    Private _ListIndex As Integer
    ''' <summary>
    ''' Set only through CueItemSegment or ReCue. While it is set, reaching the end of the audio
    ''' closes the player instead of moving on to another entry.
    ''' </summary>
    Private _Segment As MediaTiming
    ''' <summary>
    ''' Set by the first Play after an entry is opened and kept through pause and resume.
    ''' LogPlayedEntry clears it, so each entry is logged at most once.
    ''' </summary>
    Private _PlayStartedUtc As DateTime?
    ' The audio played of the entry: _Played up to the last pause, seek or loop, then on from _PlayedFrom.
    Private _Played As TimeSpan
    Private _PlayedFrom As TimeSpan
    ''' <summary>
    ''' At most one change per Reference: AddOrUpdateVolumeChange removes any change with the same
    ''' Reference before adding.
    ''' </summary>
    Private ReadOnly _VolumeChanges As New List(Of SmoothStream5.VolumeChange)
    ''' <summary>
    ''' The volume at the first tick a change ran, keyed by Reference. Every later step interpolates
    ''' from this fixed value, not from the previous step.
    ''' </summary>
    Private ReadOnly _VolumeChangeStart As New Dictionary(Of Integer, Single)
    ''' <summary>
    ''' Each notification fires once and is then removed.
    ''' </summary>
    Private ReadOnly _PositionNotifications As New List(Of SmoothStream5.AudioPlayer.PositionNotification)
    ''' <summary>
    ''' Maps the loop reference that SMX hands back to the loop's timing, so LoopStarted can set
    ''' State.ActiveLoop. It is cleared on every open.
    ''' </summary>
    Private ReadOnly _Loops As New Dictionary(Of Long, MediaLoopTiming)

    Friend Sub New(reference As Integer, device As SmxDeviceInfo, previewDevice As SmxDeviceInfo, channels As SmxTypes.SmxChannelsEnum)
        MyBase.New(reference)
        _Device = device
        ' Without a preview device, preview mode plays on the main device.
        _PreviewDevice = If(previewDevice, device)
        _Channels = channels
        _Smx = New SmxPlayer(reference, "MediaEngine")
    End Sub

#Region "Properties"

    Private _CurrentVolume As Single = 1
    Public Overrides Property CurrentVolume As Single
        Get
            Return _CurrentVolume
        End Get
        Set(value As Single)
            ' The value is passed through ModGeneral.ToRange with bounds 0 and 1 first. The
            ' equality check, the SMX volume and the event therefore all see the ranged value.
            value = CSng(ModGeneral.ToRange(value, 0, 1))
            ' Setting the same value neither touches SMX nor raises an event.
            If _CurrentVolume = value Then Return
            _CurrentVolume = value
            _Smx.Volume = value
            ' RunVolumeChanges sets this on every tick, so during a fade the event can fire up to
            ' ten times a second.
            RaiseCurrentVolumeChanged(value)
        End Set
    End Property

    Private _DefaultVolume As Single = 1
    ''' <summary>
    ''' The volume each item starts at.
    ''' </summary>
    Public Property DefaultVolume As Single
        Get
            Return _DefaultVolume
        End Get
        Set(value As Single)
            ' Unlike CurrentVolume this does not touch SMX. It takes effect only when CueEntries
            ' applies it at the next cue.
            value = CSng(ModGeneral.ToRange(value, 0, 1))
            If _DefaultVolume = value Then Return
            _DefaultVolume = value
            RaiseDefaultVolumeChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' Items cued from now on play on the preview output.
    ''' </summary>
    Public Overrides Property PreviewMode As Boolean

    ''' <summary>
    ''' Whether what the player plays goes into the engine's play logs.
    ''' </summary>
    Friend Property LogPlays As Boolean = True

    ''' <summary>
    ''' The left and right levels of the audio now playing, 0 to 1.
    ''' </summary>
    Public ReadOnly Property CurrentLevels As Single()
        Get
            Dim left, right As Single
            ' Both values are filled in through ByRef arguments.
            _Smx.GetSourceLevels(left, right)
            Return {left, right}
        End Get
    End Property

#End Region

#Region "Cue"

    Public Overrides Function CueItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        ' The item is wrapped in a one-entry list and also becomes State.MediaItem.
        Return CueEntries(SingleItemList(newMediaItem), newMediaItem, Nothing, MediaPlayerState.SegmentTypeEnum.None, params)
    End Function

    Public Overrides Function CueList(mediaList As MediaList, params As ItemParams) As Boolean
        ' State.MediaItem becomes the summary item, carrying the list's MediaId and a "n items"
        ' title, not any entry. The player's MediaId is therefore the list's.
        Return CueEntries(mediaList, mediaList.SummaryMediaItem(), Nothing, MediaPlayerState.SegmentTypeEnum.None, params)
    End Function

    Public Function CueItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As ItemParams) As Boolean
        Return CueEntries(SingleItemList(newMediaItem), newMediaItem, segment, segmentType, params)
    End Function

    Public Overrides Function PlayItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
        ' Play runs only when the cue succeeded. On a busy player the cue first closes what was
        ' there.
        Return CueItem(newMediaItem, params) AndAlso Play(SourceOf(params))
    End Function

    Public Function PlayItemSegment(newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As ItemParams) As Boolean
        Return CueItemSegment(newMediaItem, segment, segmentType, params) AndAlso Play(SourceOf(params))
    End Function

    Public Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, params As ItemParams) As Boolean
        ' Cues and seeks without playing, so the item is left cued at the new position.
        Return CueItem(newMediaItem, params) AndAlso SeekActualPosition(newPosition, SourceOf(params))
    End Function

    ''' <summary>
    ''' Cues what is cued again, from its first entry.
    ''' </summary>
    Public Overrides Function ReCue(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        If State.MediaItem Is Nothing Then Return False
        ' State.MediaItem is read as an argument before CueEntries closes the player, which clears
        ' it. The close still logs the play and raises Closed.
        Return CueEntries(_List, State.MediaItem, _Segment, State.SegmentType, New ItemParams With {.ActionSource = actionSource})
    End Function

    ''' <summary>
    ''' Drops the list's entries after the one now cued or playing.
    ''' </summary>
    Public Sub ListClearItems()
        SyncLock _Lock
            ' Keeps the entries from 0 through _ListIndex, removing from the end. For example,
            ' with 5 entries and _ListIndex 1, entries 4, 3 and 2 go, leaving 2.
            Do While _List.Items.Count > _ListIndex + 1
                _List.Items.RemoveAt(_List.Items.Count - 1)
            Loop
        End SyncLock
    End Sub

    Private Function CueEntries(list As MediaList, mediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As ItemParams) As Boolean
        SyncLock _Lock
            ' A busy player is closed first. That logs its play and raises Closed carrying the old
            ' item.
            If State.Status <> MediaPlayerState.StatusEnum.Idle Then CloseEntries(SourceOf(params))
            _List = list
            _Segment = segment
            State.MediaItem = mediaItem
            State.SegmentType = segmentType
            ' Leading Pause entries are skipped. An empty list, or one holding only Pauses, gives
            ' -1 and the cue fails.
            Dim index = FirstAudioEntry(0)
            If index < 0 OrElse Not OpenEntry(index) Then
                ' Only State.MediaItem is undone; _List and _Segment keep the new values.
                State.MediaItem = Nothing
                Return False
            End If
            ' OpenEntry applied the old _CurrentVolume to SMX. This resets it to DefaultVolume,
            ' and the setter updates SMX only when the two differ.
            CurrentVolume = DefaultVolume
            RaiseMediaItemChanged(mediaItem)
            RaiseEvent ItemCuedEvent(Me, New ItemCuedEventClass With {.PlayerReference = Reference, .MediaItem = mediaItem, .Duration = _Smx.Duration})
            RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.Cued, SourceOf(params)))
            Return True
        End SyncLock
    End Function

    Private Shared Function SourceOf(params As ItemParams) As PlayerEventArgs.ActionSourceEnum
        ' A call without params is reported as Unknown.
        Return If(params Is Nothing, PlayerEventArgs.ActionSourceEnum.Unknown, params.ActionSource)
    End Function

    Private Shared Function SingleItemList(item As MediaItem) As MediaList
        Dim list As New MediaList With {.MediaId = item.MediaId}
        list.AddItem(item)
        Return list
    End Function

    Private Function FirstAudioEntry(fromIndex As Integer) As Integer
        For i = fromIndex To _List.Items.Count - 1
            ' Returns the first non-Pause index at or after fromIndex. For example, with [A,
            ' Pause, B] and fromIndex 1 it returns 2.
            If _List.Items(i).ContentType <> MediaItem.ContentTypesEnum.Pause Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Opens the list's entry on the output and cues it (at the segment's start, when one was given).
    ''' </summary>
    Private Function OpenEntry(index As Integer) As Boolean
        Dim entry = _List.Items(index)
        Try
            ' Wait blocks until SMX has closed. Failures come back wrapped in AggregateException,
            ' which the Catch unwraps.
            If _Smx.State <> Smx.PlayerStateEnum.Closed Then _Smx.CloseAsync().Wait()
            _Loops.Clear()
            ' The segment cued, else the entry's MediaLength when it has one, else the whole file.
            Dim played = If(_Segment, If(entry.MediaLength IsNot Nothing AndAlso entry.MediaLength.HasLength, entry.MediaLength, Nothing))
            _Played = TimeSpan.Zero
            ' Counting starts where the audio will start. For example, a segment from 0:30 gives
            ' _PlayedFrom 0:30, so a pause at 0:45 counts 15 seconds.
            _PlayedFrom = If(played Is Nothing, TimeSpan.Zero, played.Start)
            State.Status = MediaPlayerState.StatusEnum.Loading
            _Smx.OpenAsync(entry.MediaLocation, SmxTypes.AudioSourceTypeEnum.AudioFile, If(PreviewMode, _PreviewDevice, _Device), _Channels, Smx.OpenTimeout).Wait()
            _Smx.CueAsync().Wait()
            If played IsNot Nothing Then
                ' The audio stops at the end of the stretch played, not at the end of the file.
                _Smx.MaxDuration = played.End
                ' A segment is always sought to, even at zero. A MediaLength is sought to only
                ' when it starts after zero, since a freshly cued file is at zero.
                If _Segment IsNot Nothing OrElse played.Start > TimeSpan.Zero Then _Smx.Seek(played.Start)
            End If
            For Each loopTiming In entry.Loops
                Dim loopReference As Integer
                ' loopReference comes back through ByRef. A negative Repeats makes CUInt throw,
                ' which lands in the Catch and fails the cue.
                _Smx.AddLoop(loopTiming.Start, loopTiming.Duration, CUInt(loopTiming.Repeats), loopReference)
                _Loops(loopReference) = loopTiming
            Next
            _Smx.Volume = _CurrentVolume
            _ListIndex = index
            State.Status = MediaPlayerState.StatusEnum.Cued
            ' Shows the position after any seek while cued.
            UpdatePosition()
            Return True
        Catch ex As Exception
            ' A failed open leaves the player Idle, with the error raised as PlayerError.
            State.Status = MediaPlayerState.StatusEnum.Idle
            RaisePlayerError($"cueing '{entry}' on player {Reference}", If(TypeOf ex Is AggregateException, ex.InnerException, ex))
            Return False
        End Try
    End Function

#End Region

#Region "Play, Pause, Close"

    Public Overrides Function Play(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        ' Status is tested as bit flags, so only Cued or Paused can start. Playing or Idle returns
        ' False.
        If (State.Status And (MediaPlayerState.StatusEnum.Cued Or MediaPlayerState.StatusEnum.Paused)) = 0 Then Return False
        ' A PreviewActionEvent handler that sets Handled stops the start. This check runs before
        ' the lock is taken.
        If Not PreviewAction(PlayerEventArgs.ActionEnum.Started, actionSource) Then Return False
        SyncLock _Lock
            ' A nonzero result from SMX leaves the status unchanged and returns False.
            If _Smx.PlayAsync().Result <> 0 Then Return False
            ' A resume keeps the original start time for the play log.
            If _PlayStartedUtc Is Nothing Then _PlayStartedUtc = DateTime.UtcNow
            State.Status = MediaPlayerState.StatusEnum.Playing
            _PositionTimer.Start()
            RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.Started, actionSource))
            Return True
        End SyncLock
    End Function

    Public Overrides Function Pause(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        If State.Status <> MediaPlayerState.StatusEnum.Playing Then Return False
        If Not PreviewAction(PlayerEventArgs.ActionEnum.Paused, actionSource) Then Return False
        SyncLock _Lock
            If _Smx.PauseAsync().Result <> 0 Then Return False
            _PositionTimer.Stop()
            ' Counts the stretch played up to the pause. For example, with _PlayedFrom at 10
            ' seconds and a pause at 25, _Played grows by 15 and _PlayedFrom becomes 25.
            CountPlayed(_Smx.Position)
            State.Status = MediaPlayerState.StatusEnum.Paused
            UpdatePosition()
            RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.Paused, actionSource))
            Return True
        End SyncLock
    End Function

    Public Overrides Function Close(Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        ' An Idle player has nothing to close, so no event is raised.
        If State.Status = MediaPlayerState.StatusEnum.Idle Then Return False
        If Not PreviewAction(PlayerEventArgs.ActionEnum.Closed, actionSource) Then Return False
        SyncLock _Lock
            CloseEntries(actionSource)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes the audio and empties the player; the Closed action carries the item it held.
    ''' </summary>
    Private Sub CloseEntries(actionSource As PlayerEventArgs.ActionSourceEnum)
        ' Set for the whole close so that State shows a close in progress while the events below
        ' run.
        State.ClosingInProgress = True
        _PositionTimer.Stop()
        ' Logged before SMX closes, because the log reads _Smx.Position while Status is still
        ' Playing.
        LogPlayedEntry()
        Try
            ' A close error is reported, but the player is still emptied below.
            _Smx.CloseAsync().Wait()
        Catch ex As Exception
            RaisePlayerError($"closing player {Reference}", If(TypeOf ex Is AggregateException, ex.InnerException, ex))
        End Try
        ' Built before State is cleared, so Closed carries the item and position the player held.
        Dim e = NewEventArgs(PlayerEventArgs.ActionEnum.Closed, actionSource)
        _VolumeChanges.Clear()
        _VolumeChangeStart.Clear()
        _PositionNotifications.Clear()
        State.Status = MediaPlayerState.StatusEnum.Idle
        State.MediaItem = Nothing
        State.ActiveLoop = Nothing
        State.PlayedTimeActual = TimeSpan.Zero
        State.RemainingTimeActual = TimeSpan.Zero
        State.OverallPercentPlayedActual = 0
        RaiseMediaItemChanged(Nothing)
        RaiseAction(e)
        State.ClosingInProgress = False
    End Sub

    Private Sub LogPlayedEntry()
        If _PlayStartedUtc Is Nothing Then Return
        ' When plays are not logged, the start time is still dropped so that the next entry starts
        ' fresh.
        If Not LogPlays Then _PlayStartedUtc = Nothing : Return
        Dim log As New PlayLogItem With {.MediaId = _List.Items(_ListIndex).MediaId, .MediaItem = _List.Items(_ListIndex), .PlayerNumber = Reference,
                                         .StartDateTimeUtc = _PlayStartedUtc.Value, .PreviewMode = PreviewMode,
                                         .PlayedDuration = _Played + If(State.Status = MediaPlayerState.StatusEnum.Playing, _Smx.Position - _PlayedFrom, TimeSpan.Zero)}
        _PlayStartedUtc = Nothing
        RaiseEvent ItemPlayedEvent(Me, log)
    End Sub

    ''' <summary>
    ''' At the end of an entry's audio the next entry is played (or only cued after a Pause
    ''' entry); after the last one the player closes.
    ''' </summary>
    Private Sub _Smx_AudioEndReached(sender As Object, e As SmxPlayerAudioEndReachedEventArgs) Handles _Smx.AudioEndReached
        ' Ends caused by closing, including OpenEntry's close before a reopen, are handled by
        ' whoever closed.
        If e.Reason = SmxTypes.AudioEndReachedReasonEnum.FromCloseMethod Then Return
        ' Runs off the render thread, which closing the player waits for.
        Task.Run(
            Sub()
                SyncLock _Lock
                    ' The player may have been paused, closed or re-cued before this task got the
                    ' lock.
                    If State.Status <> MediaPlayerState.StatusEnum.Playing Then Return
                    _PositionTimer.Stop()
                    LogPlayedEntry()
                    Dim nextIndex = FirstAudioEntry(_ListIndex + 1)
                    ' A segment, the last entry or a failed open closes the player. A one-item
                    ' list always takes this path.
                    If nextIndex < 0 OrElse _Segment IsNot Nothing OrElse Not OpenEntry(nextIndex) Then
                        CloseEntries(PlayerEventArgs.ActionSourceEnum.Playback)
                    ElseIf _List.Items(nextIndex - 1).ContentType = MediaItem.ContentTypesEnum.Pause Then
                        RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.Cued, PlayerEventArgs.ActionSourceEnum.Playback))
                    Else
                        ' SyncLock is re-entrant, so Play takes the lock again on this thread. A
                        ' preview handler can still refuse, leaving the entry Cued.
                        Play(PlayerEventArgs.ActionSourceEnum.Playback)
                    End If
                End SyncLock
            End Sub)
    End Sub

#End Region

#Region "Seek"

    ''' <summary>
    ''' Seeks to a position of the audio file.
    ''' </summary>
    Public Overrides Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        If State.Status = MediaPlayerState.StatusEnum.Idle Then Return False
        If Not PreviewAction(PlayerEventArgs.ActionEnum.PositionChange, actionSource) Then Return False
        SyncLock _Lock
            ' Counts the stretch before the jump while playing. When paused, Pause has already
            ' counted it.
            If State.Status = MediaPlayerState.StatusEnum.Playing Then CountPlayed(_Smx.Position)
            ' 1 (S_FALSE) is a seek on a stream that was already reset.
            Dim hr = _Smx.Seek(newPosition)
            ' Any other result leaves the position and the counters unchanged.
            If hr <> 0 AndAlso hr <> 1 Then Return False
            ' Counting goes on from the new position, whether playing, paused or cued.
            _PlayedFrom = newPosition
            UpdatePosition()
            RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.PositionChange, actionSource))
            Return True
        End SyncLock
    End Function

    Public Overrides Function SeekActualPercent(seekPercentage As Double, Optional actionSource As PlayerEventArgs.ActionSourceEnum = PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        ' seekPercentage runs from 0 to 100 of the file's duration. For example, 25 on a 4-minute
        ' file seeks to 1:00.
        Return SeekActualPosition(TimeSpan.FromTicks(CLng(_Smx.Duration.Ticks * seekPercentage / 100)), actionSource)
    End Function

    ''' <summary>
    ''' Seeks to a position within what was cued: from the segment's start, when a segment was cued.
    ''' </summary>
    Public Function SeekPosition(newPosition As TimeSpan, actionSource As PlayerEventArgs.ActionSourceEnum) As Boolean
        ' For example, with a segment starting at 0:30, a newPosition of 0:05 seeks to 0:35 in the
        ' file.
        Return SeekActualPosition(If(_Segment Is Nothing, TimeSpan.Zero, _Segment.Start) + newPosition, actionSource)
    End Function

    Public Function SeekPercent(seekPercentage As Double, actionSource As PlayerEventArgs.ActionSourceEnum) As Boolean
        If _Segment Is Nothing Then Return SeekActualPercent(seekPercentage, actionSource)
        ' For example, 50 on a segment 20 seconds long seeks to its start plus 10 seconds.
        Return SeekPosition(TimeSpan.FromTicks(CLng(_Segment.Duration.Ticks * seekPercentage / 100)), actionSource)
    End Function

#End Region

#Region "Volume changes"

    ''' <summary>
    ''' Adds the change, or replaces the one with the same Reference.
    ''' </summary>
    Public Function AddOrUpdateVolumeChange(change As SmoothStream5.VolumeChange) As Boolean
        If change Is Nothing Then Return False
        SyncLock _Lock
            ' Removing first also drops the stored start volume, so the replacement interpolates
            ' from the volume at its own first tick.
            RemoveVolumeChange(CType(change.Reference, MediaPlayerState.VolumeChangeReasonEnum))
            _VolumeChanges.Add(change)
            Return True
        End SyncLock
    End Function

    Public Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        SyncLock _Lock
            _VolumeChangeStart.Remove(changeReference)
            ' True only when a change with this Reference existed.
            Return _VolumeChanges.RemoveAll(Function(c) c.Reference = changeReference) > 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Fades the item out from startTime over duration and closes it; FadeNotification is raised
    ''' when the volume falls to notifyVolume.
    ''' </summary>
    Public Overrides Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        ' A fade out always ends at volume 0 and closes the player when complete.
        Return AddOrUpdateVolumeChange(New SmoothStream5.VolumeChange With {.Reference = changeReference, .StartTime = startTime, .Duration = duration,
                                                                            .ToVolume = 0, .NotifyVolume = notifyVolume, .CloseWhenComplete = True})
    End Function

    Public Overrides Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
        Return AddOrUpdateVolumeChange(New SmoothStream5.VolumeChange With {.Reference = changeReference, .StartTime = startTime, .Duration = duration, .ToVolume = toVolume})
    End Function

    Public Function GetVolumeChangeReferences() As List(Of Integer)
        SyncLock _Lock
            ' Returns a copy made under the lock, so callers can enumerate it while the timer
            ' changes the list.
            Return _VolumeChanges.Select(Function(c) c.Reference).ToList()
        End SyncLock
    End Function

    Public Function GetVolumeChanges() As List(Of SmoothStream5.VolumeChange)
        SyncLock _Lock
            Return _VolumeChanges.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves the volume along each change whose start has been reached; a finished change is
    ''' dropped (and closes the item when it is a fade out).
    ''' </summary>
    Private Sub RunVolumeChanges(position As TimeSpan)
        ' The snapshot allows changes to be removed inside the loop. The position compared is the
        ' file position from UpdatePosition.
        For Each change In _VolumeChanges.Where(Function(c) position >= c.StartTime).ToList()
            If Not _VolumeChangeStart.ContainsKey(change.Reference) Then _VolumeChangeStart(change.Reference) = _CurrentVolume
            Dim fromVolume = _VolumeChangeStart(change.Reference)
            ' For example, from 0.8 to 0 over 2 seconds, one second after StartTime gives progress
            ' 0.5 and volume 0.4. A duration of zero or less jumps straight to ToVolume.
            Dim progress = If(change.Duration <= TimeSpan.Zero, 1, Math.Min(1, (position - change.StartTime).Ticks / change.Duration.Ticks))
            Dim before = _CurrentVolume
            CurrentVolume = CSng(fromVolume + (change.ToVolume - fromVolume) * progress)
            ' Fires once, on the tick on which the volume crosses NotifyVolume downward. A
            ' negative NotifyVolume never fires.
            If change.NotifyVolume >= 0 AndAlso before > change.NotifyVolume AndAlso _CurrentVolume <= change.NotifyVolume Then
                RaiseAction(NewEventArgs(PlayerEventArgs.ActionEnum.FadeNotification, PlayerEventArgs.ActionSourceEnum.Playback))
            End If
            If progress >= 1 Then
                _VolumeChanges.Remove(change)
                _VolumeChangeStart.Remove(change.Reference)
                ' CloseEntries has emptied the change lists, so the loop stops here.
                If change.CloseWhenComplete Then CloseEntries(PlayerEventArgs.ActionSourceEnum.Playback) : Return
            End If
        Next
    End Sub

#End Region

#Region "Position notifications and loops"

    Public Function AddPositionNotification(position As SmoothStream5.AudioPlayer.PositionNotification) As Boolean
        If position Is Nothing Then Return False
        SyncLock _Lock
            _PositionNotifications.Add(position)
            Return True
        End SyncLock
    End Function

    Public Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean
        SyncLock _Lock
            Return _PositionNotifications.RemoveAll(Function(n) n.NotifyReference = notifyReference AndAlso n.UserData = userData) > 0
        End SyncLock
    End Function

    Private Sub RunPositionNotifications(position As TimeSpan)
        ' Checked every 100 ms, so a notification can fire up to a tick late. A seek past one or
        ' more notifications fires them all on the next tick.
        For Each notification In _PositionNotifications.Where(Function(n) position >= n.Position).ToList()
            _PositionNotifications.Remove(notification)
            Dim e = NewEventArgs(PlayerEventArgs.ActionEnum.PositionNotification, PlayerEventArgs.ActionSourceEnum.Playback)
            e.NotifyReference = notification.NotifyReference
            e.UserData = notification.UserData
            RaiseAction(e)
        Next
    End Sub

    ''' <summary>
    ''' Leaves the loop now playing: at once, or at the end of its current pass.
    ''' </summary>
    Public Overrides Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean
        SyncLock _Lock
            If State.ActiveLoop Is Nothing Then Return False
            ' ExitNow leaves the loop at once, and ExitAtNextEnd finishes the current pass. The
            ' result is True only when SMX returns 0.
            Return _Smx.ExitLoop(If(jumpToLoopEnd, Smx.ExitLoopEnum.ExitNow, Smx.ExitLoopEnum.ExitAtNextEnd)) = 0
        End SyncLock
    End Function

    Private Sub _Smx_LoopStarted(sender As Object, e As SmxLoopStartedEventArgs) Handles _Smx.LoopStarted
        Dim loopTiming As MediaLoopTiming = Nothing
        ' A loop reference not added by OpenEntry for this entry leaves ActiveLoop unchanged.
        If _Loops.TryGetValue(e.LoopReference, loopTiming) Then State.ActiveLoop = loopTiming
    End Sub

    Private Sub _Smx_LoopEnded(sender As Object, e As SmxLoopEndedEventArgs) Handles _Smx.LoopEnded
        State.ActiveLoop = Nothing
        ' A repeat moves the position back to the loop's start: what it jumped back was played.
        _Played += e.ClockPosition - _Smx.Position
    End Sub

    ''' <summary>
    ''' Adds what was played from _PlayedFrom to the position given, and goes on from there.
    ''' </summary>
    Private Sub CountPlayed(position As TimeSpan)
        ' For example, with _PlayedFrom at 10 seconds and a position of 25, 15 seconds are added
        ' and counting goes on from 25.
        _Played += position - _PlayedFrom
        _PlayedFrom = position
    End Sub

#End Region

#Region "Position"

    Private Sub UpdatePosition()
        Dim position = _Smx.Position
        Dim duration = _Smx.Duration
        State.PlayedTimeActual = position
        ' Never negative, even when the position is past the reported duration.
        State.RemainingTimeActual = If(duration > position, duration - position, TimeSpan.Zero)
        ' For example, 30 seconds into a 2-minute file gives 25. A zero duration gives 0.
        State.OverallPercentPlayedActual = If(duration > TimeSpan.Zero, 100 * position.Ticks / duration.Ticks, 0)
    End Sub

    Private Sub _PositionTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PositionTimer.Elapsed
        ' When the lock is busy with a cue, seek or close, this tick is skipped rather than
        ' waiting, so ticks do not pile up.
        If Not Monitor.TryEnter(_Lock) Then Return
        Try
            ' A tick can still arrive after the timer was stopped.
            If State.Status <> MediaPlayerState.StatusEnum.Playing Then Return
            UpdatePosition()
            RaisePositionChanged()
            Dim levels = CurrentLevels
            RaiseActualPositionAndLevels(State.PlayedTimeActual, _Smx.Duration, levels(0), levels(1))
            RunPositionNotifications(State.PlayedTimeActual)
            ' Runs last because a finished fade out closes the player.
            RunVolumeChanges(State.PlayedTimeActual)
        Finally
            Monitor.Exit(_Lock)
        End Try
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _Lock
            ' A busy player is closed first, so its play is logged and Closed is raised before the
            ' timer and SMX are disposed.
            If State.Status <> MediaPlayerState.StatusEnum.Idle Then CloseEntries(PlayerEventArgs.ActionSourceEnum.ApplicationCode)
            _PositionTimer.Dispose()
            _Smx.Dispose()
        End SyncLock
    End Sub

End Class

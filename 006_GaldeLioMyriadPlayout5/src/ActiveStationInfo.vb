' Holds one station's playout state: the database, shared playout log, audio engine (Qae), on-air
' control, hardware manager, network and Ocp connections, service host and directory database,
' each exposed as a change-notifying property. Events from the audio engine, on-air control and
' connections become hardware status-light states. Hardware line events flow back the other way
' into log, dashboard, segue editor, audio engine and on-air actions. A periodic tick drives
' CheckScheduleAheadAsync, which finds the first and last missing or unmerged hours ahead and
' auto-schedules them after a cancellable ten-second countdown. The constructor links the objects,
' and CloseConnections sets the properties to Nothing, which also detaches the WithEvents
' handlers.
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AutoSchedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports Prism.Commands

''' <summary>
''' Most property setters follow one pattern: they store and notify only when the value differs.
''' When the old value is Nothing they always store and notify, so assigning Nothing over Nothing
''' still raises PropertyChanged.
''' </summary>
Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Records metric events for this instance: the hardware on-air actions and the result of each
    ''' schedule-ahead run.
    ''' </summary>
    Private _MetricsWatcher As New GaldeLio.Common5.Metrics.ObjectWatcher(Me)


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called by the setters after they store a changed value; the name passed must match the
    ''' property name for bindings to refresh.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Gate for the schedule-ahead check. It proceeds only when all of these hold: scheduling
    ''' settings exist, an audio engine is set, hours-ahead is not none, the minute passes IsInRange
    ''' with 10 and 49, the minute has reached the configured minutes past the hour, and the
    ''' next-check time is unset or reached. Example: with that setting at 20, a tick at 14:25 runs
    ''' the check if due, while a tick at 14:15 does not.
    ''' </summary>
    Public Sub AppPeriodicTimerTick()
        If MyriadLog.StationSettings.Scheduling IsNot Nothing Then
            Select Case Qae IsNot Nothing
                Case True
                    Select Case MyriadLog.StationSettings.Scheduling.AutoScheduleHoursAhead
                        Case StationSettings.AutoScheduleHoursEnum.none
                            'no need to auto-create more hours
                        Case Else
                            If IsInRange(Date.Now.Minute, 10, 49) Then
                                If Date.Now.Minute >= MyriadLog.StationSettings.Scheduling.AutoScheduleHoursAheadMinsPastHour Then
                                    ' The due time is Nothing after
                                    ' ResetScheduleAheadNextCheckDue; otherwise it is the top of a
                                    ' UTC hour, so a finished run silences further checks until
                                    ' that hour.
                                    If _ScheduleAheadNextCheckUtc = Nothing OrElse Date.UtcNow >= _ScheduleAheadNextCheckUtc Then
                                        ' Started without awaiting; ticks that overlap a run
                                        ' already in progress are turned away by the semaphore
                                        ' inside the method.
                                        CheckScheduleAheadAsync()
                                    End If
                                End If
                            End If
                    End Select
            End Select
        End If
    End Sub

    ''' <summary>
    ''' When Nothing, schedule-ahead runs without a docked progress bar, and the Running action has
    ''' no bar to show.
    ''' </summary>
    Public AppCallback As IAppCallback

    Private _MyriadDatabase As MyriadDatabaseBase
    ''' <summary>
    ''' Setting this to Nothing also clears MyriadLog, OnAir and Qae, which detaches the WithEvents
    ''' handlers on those objects; CloseConnections relies on this. Assigning a new database does
    ''' not load a log; within this class only the constructor calls GetSharedPlayoutLog.
    ''' </summary>
    Public Property MyriadDatabase() As MyriadDatabaseBase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabaseBase)
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                If _MyriadDatabase Is Nothing Then
                    MyriadLog = Nothing
                    OnAir = Nothing
                    Qae = Nothing
                End If
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private _StationInfo As StationInfo
    ''' <summary>
    ''' Only code in the same assembly can replace the station. Its StationId filters which Qae
    ''' status lights this instance drives, and its name is used in directory events; it also keys
    ''' the split-group writes.
    ''' </summary>
    Public Property StationInfo() As StationInfo
        Get
            Return _StationInfo
        End Get
        Friend Set
            If _StationInfo Is Nothing OrElse Not _StationInfo.Equals(value) Then
                _StationInfo = Value
                NotifyPropertyChanged("StationInfo")
            End If
        End Set
    End Property

    Private _MediaEngine As MediaEngine
    Public Property MediaEngine() As MediaEngine
        Get
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
                NotifyPropertyChanged("MediaEngine")
            End If
        End Set
    End Property

    Private _MyriadLog As ILog
    ''' <summary>
    ''' Assigned in the constructor and cleared by the MyriadDatabase setter. When the log is the
    ''' concrete MyriadLog type, its OnAirControl becomes OnAir, which replays its status onto the
    ''' lights. Any other ILog implementation leaves OnAir as it was, and so does assigning Nothing.
    ''' </summary>
    Public Property MyriadLog() As ILog
        Get
            Return _MyriadLog
        End Get
        Private Set(value As ILog)
            If _MyriadLog Is Nothing OrElse Not _MyriadLog.Equals(value) Then
                _MyriadLog = value
                If _MyriadLog IsNot Nothing AndAlso TypeOf (_MyriadLog) Is MyriadLog Then
                    OnAir = DirectCast(_MyriadLog, MyriadLog).OnAirControl
                End If
                NotifyPropertyChanged("MyriadLog")
            End If
        End Set
    End Property



    Private WithEvents _Qae As QnxtAudioEngine
    ''' <summary>
    ''' WithEvents, so replacing the engine moves the mode, position, promotion and completion
    ''' handlers to the new one. Whichever of Qae and ServiceHost is set second hands the engine to
    ''' the host. This happens only if the host has none yet, so an engine already on the host is
    ''' not replaced here.
    ''' </summary>
    Public Property Qae() As QnxtAudioEngine
        Get
            Return _Qae
        End Get
        Set(ByVal value As QnxtAudioEngine)
            If _Qae Is Nothing OrElse Not _Qae.Equals(value) Then
                _Qae = value
                If _Qae IsNot Nothing Then
                    If _ServiceHost IsNot Nothing AndAlso _ServiceHost.Qae Is Nothing Then
                        _ServiceHost.Qae = Qae
                    End If
                End If
                NotifyPropertyChanged("Qae")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last values drawn on the item lights. UpdateQaeCurrentItemStatus compares against the
    ''' reference and section to skip repeat redraws. The Plus10 flag is written by position events
    ''' and read when drawing the Plus10 light.
    ''' </summary>
    Private _LastQaeItemReference As Long
    Private _LastQaeItemCurrentSection As MediaPlayerState.CurrentSectionEnum
    Private _LastQaeItemPlus10 As Boolean

    ''' <summary>
    ''' Saves whether the engine is running, then redraws the mode lights. Status is lit in every
    ''' mode but Standby, Play only in Go, Pause in Pause or PauseWaiting, and Learn only in Seg_Ed.
    ''' Lines are gathered both from direct QAEStatus assignments and from the status-display lines
    ''' of other devices.
    ''' </summary>
    Private Sub _Qae_ModeChangedEvent(sender As QnxtAudioEngine, e As QnxtAudioEngine.ModeChangedEventArgs) Handles _Qae.ModeChangedEvent
        PlayoutSettingsCore.LastQaeWasRunning = sender.QaeState.IsRunning

        If _HardwareManager IsNot Nothing Then
            Dim lines As List(Of Hardware.HardwareManagerBase.LineAssignment) =
                (From l As Hardware.HardwareManagerBase.LineAssignment In _HardwareManager.LineAssignments
                    Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.QAEStatus
                    Select l).ToList
            Dim otherLines As New List(Of Hardware.OtherDeviceBase.StatusDisplayLine)
            For Each od As Hardware.OtherDeviceBase In _HardwareManager.OtherDevices
                otherLines.AddRange((From l As Hardware.OtherDeviceBase.StatusDisplayLine In od.StatusDisplayLines
                                        Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.QAEStatus
                                        Select l).ToList)
            Next

            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Status, If(e.NewMode = DbCoreShared.QaeModeEnum.Standby, HardwareLineStateEnum.Off, HardwareLineStateEnum.HasAction))
            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Play, If(e.NewMode = DbCoreShared.QaeModeEnum.Go, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Pause, If(e.NewMode = DbCoreShared.QaeModeEnum.Pause Or e.NewMode = DbCoreShared.QaeModeEnum.PauseWaiting, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Learn, If(e.NewMode = DbCoreShared.QaeModeEnum.Seg_Ed, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))

            ' Standby turns off the item, crossfade and current item lights. Any other mode redraws
            ' them from the first active item, forced so the dedupe in UpdateQaeCurrentItemStatus
            ' does not skip the redraw.
            If e.NewMode = DbCoreShared.QaeModeEnum.Standby Then
                SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Item, HardwareLineStateEnum.Off)
                SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.CrossFade, HardwareLineStateEnum.Off)
                For Each display In {Hardware.QaeStatus.DisplayEnum.Cue, Hardware.QaeStatus.DisplayEnum.CipOverride, Hardware.QaeStatus.DisplayEnum.Plus10}
                    SetQaeHardwareLineStates(lines, otherLines, display, HardwareLineStateEnum.Off)
                Next
            Else
                ' Passes Nothing when the engine has no active items; UpdateQaeCurrentItemStatus
                ' then draws nothing, and those lights keep their last state.
                UpdateQaeCurrentItemStatus(sender, sender.ActiveItems?.QaeItems?.FirstOrDefault(), True)
            End If
        End If
    End Sub

    Private Sub _Qae_CurrentItemPositionChanged(sender As QaeBaseItem, e As QnxtAudioEngine.QaeItemPositionUpdate) Handles _Qae.CurrentItemPositionChanged
        ' Position updates arrive often, so they go through unforced and redraw lights only when
        ' the item or its section has changed, or the ten seconds to the next item have begun.
        If sender?.LogItem IsNot Nothing Then
            ' Example: 12 seconds left to the next item gives True, and at 9 seconds it becomes
            ' False. That single flip forces a redraw so the Plus10 light goes off even though the
            ' item and section are unchanged.
            Dim plus10 As Boolean = e.RemainingToNextTs > TimeSpan.FromSeconds(10)
            Dim plus10Changed As Boolean = plus10 <> _LastQaeItemPlus10
            _LastQaeItemPlus10 = plus10
            UpdateQaeCurrentItemStatus(_Qae, sender, plus10Changed)
        End If
    End Sub

    Private Sub _Qae_ActiveItemPromotedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemPromotedEvent
        ' A newly promoted item always redraws, even if its reference and section match the last
        ' drawn item.
        UpdateQaeCurrentItemStatus(sender, e.Item, True)
    End Sub

    Private Sub _Qae_ItemCompletedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ItemCompletedEvent
        ' Draws the completed state first. Current and next items are recomputed and sent to Ocp,
        ' and to the network when it is connected, only if the first active item is still the
        ' completed one. If e.Item has no log item, the comparison yields Nothing and counts as
        ' false.
        UpdateQaeCurrentItemStatus(sender, e.Item, True)

        Dim firstActiveItem As QaeBaseItem = sender.ActiveItems.QaeItems.FirstOrDefault
        If firstActiveItem?.LogItem IsNot Nothing Then
            If firstActiveItem.LogItem.Reference = e.Item.LogItem?.Reference Then
                MyriadNetConnectionBase.UpdateCurrentAndNextLogItems(Qae)
                If Ocp IsNot Nothing Then Ocp.SendCurrentAndNextLogItems()
                If Network IsNot Nothing AndAlso Network.IsConnected Then Network.SendCurrentAndNextLogItems()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the item-related lights for one audio engine item. Unforced calls return early when
    ''' both the item's log reference and its section match the last drawn values, which keeps
    ''' frequent position updates from reaching the hardware. A Nothing item draws nothing.
    ''' </summary>
    Private Sub UpdateQaeCurrentItemStatus(audioEngine As QaeBase, item As QaeBaseItem, forceUpdate As Boolean)
        If item IsNot Nothing Then
            Dim qaeItem As QaeBaseItem = item
            If forceUpdate OrElse
                    qaeItem.LogItem.Reference <> _LastQaeItemReference OrElse
                    qaeItem.CurrentSection <> _LastQaeItemCurrentSection Then

                ' Stored before drawing, so the Select Case statements below read the section just
                ' taken from this item.
                _LastQaeItemReference = qaeItem.LogItem.Reference
                _LastQaeItemCurrentSection = qaeItem.CurrentSection

                Dim lines As List(Of Hardware.HardwareManagerBase.LineAssignment) =
                    (From l As Hardware.HardwareManagerBase.LineAssignment In _HardwareManager.LineAssignments
                     Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.QAEStatus
                     Select l).ToList
                Dim otherLines As New List(Of Hardware.OtherDeviceBase.StatusDisplayLine)
                For Each od As Hardware.OtherDeviceBase In _HardwareManager.OtherDevices
                    otherLines.AddRange((From l As Hardware.OtherDeviceBase.StatusDisplayLine In od.StatusDisplayLines
                                            Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.QAEStatus
                                            Select l).ToList)
                Next

                ' The item waits for Go (Cue), or it plays (CipOverride, and Plus10 while more than
                ' ten seconds are left to the next item).
                Dim isPlaying As Boolean = Not qaeItem.IsCompleted AndAlso qaeItem.IsPausable
                ' Example: a completed item turns Cue, CipOverride and Plus10 off. An item that is
                ' neither completed nor pausable lights Cue only. A pausable, unfinished item
                ' lights CipOverride, and Plus10 too while the stored flag is True.
                SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Cue, If(qaeItem.IsCompleted OrElse isPlaying, HardwareLineStateEnum.Off, HardwareLineStateEnum.HasAction))
                SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.CipOverride, If(isPlaying, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
                SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Plus10, If(isPlaying AndAlso _LastQaeItemPlus10, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))

                ' A completed item lights Item with HasAction and turns CrossFade off. Otherwise
                ' Item is steady only while segue ducking and off in every other section.
                If qaeItem.IsCompleted Then
                    SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Item, HardwareLineStateEnum.HasAction)
                    SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.CrossFade, HardwareLineStateEnum.Off)
                Else
                    Select Case _LastQaeItemCurrentSection
                        Case MediaPlayerState.CurrentSectionEnum.SegueDucking
                            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Item, HardwareLineStateEnum.IsOn)
                        Case Else
                            SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.Item, HardwareLineStateEnum.Off)
                    End Select

                    Dim HardwareLineState = HardwareLineStateEnum.Off
                    ' The crossfade light is steady in Extro, off in SegueDucking, and
                    ' HasAction in every other section.
                    Select Case _LastQaeItemCurrentSection
                        Case MediaPlayerState.CurrentSectionEnum.Extro
                            HardwareLineState = HardwareLineStateEnum.IsOn
                        Case MediaPlayerState.CurrentSectionEnum.SegueDucking
                            HardwareLineState = HardwareLineStateEnum.Off
                        Case Else
                            HardwareLineState = HardwareLineStateEnum.HasAction
                    End Select
                    SetQaeHardwareLineStates(lines, otherLines, Hardware.QaeStatus.DisplayEnum.CrossFade, HardwareLineState)
                End If
            End If
        End If
    End Sub


#Region "AutoScheduleStatus"
    ''' <summary>
    ''' Lifecycle of one schedule-ahead run: Pending during the countdown, Cancelled after the user
    ''' cancels it, Running while the schedule is built, and Off once the finally block resets it.
    ''' </summary>
    Enum AutoScheduleStatusEnum
        [Off] = 0
        Pending = 1
        Cancelled = 2
        Running = 3
    End Enum

    Private _ScheduleAheadNextCheckUtc As Date
    ''' <summary>
    ''' Rounds the current UTC time down to its hour and adds one hour. Example: called at 14:25
    ''' UTC, the next check is due at 15:00 UTC; called at 23:40 UTC, it is due at 00:00 the next
    ''' day.
    ''' </summary>
    Private Sub UpdateScheduleAheadNextCheckDue()
        _ScheduleAheadNextCheckUtc = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour).AddHours(1)
    End Sub

    ''' <summary>
    ''' Clears the due time, so the next tick inside the minute window runs the check at once.
    ''' Called when on-air control becomes controlled.
    ''' </summary>
    Public Sub ResetScheduleAheadNextCheckDue()
        _ScheduleAheadNextCheckUtc = Nothing
    End Sub

    Private _AutoScheduleStatus As AutoScheduleStatusEnum
    ''' <summary>
    ''' Raises CanExecuteChanged on every change, so the action button follows the status: enabled
    ''' for Pending and Running, disabled for Off and Cancelled.
    ''' </summary>
    Public Property AutoScheduleStatus() As AutoScheduleStatusEnum
        Get
            Return _AutoScheduleStatus
        End Get
        Set(value As AutoScheduleStatusEnum)
            If Not _AutoScheduleStatus.Equals(value) Then
                _AutoScheduleStatus = value
                NotifyPropertyChanged("AutoScheduleStatus")
                AutoScheduleActionCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _AutoScheduleStartCountDownCaption As String
    ''' <summary>
    ''' Shows the seconds left in the countdown; it is set to empty before the countdown and in the
    ''' finally block.
    ''' </summary>
    Public Property AutoScheduleStartCountDownCaption() As String
        Get
            Return _AutoScheduleStartCountDownCaption
        End Get
        Set(value As String)
            If _AutoScheduleStartCountDownCaption Is Nothing OrElse Not _AutoScheduleStartCountDownCaption.Equals(value) Then
                _AutoScheduleStartCountDownCaption = value
                NotifyPropertyChanged("AutoScheduleStartCountDownCaption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The progress bar is requested when a run starts and released in the finally block; the
    ''' visible flag keeps the bar from being displayed twice in one run.
    ''' </summary>
    Private _AutoSchedulingProgress As ProgressClass
    Private _IsAutoSchedulingProgressVisible As Boolean
    Private _AutoScheduleActionCommand As New DelegateCommand(AddressOf ExecuteAutoScheduleAction, AddressOf CanExecuteAutoScheduleAction)
    Public ReadOnly Property AutoScheduleActionCommand() As DelegateCommand
        Get
            Return _AutoScheduleActionCommand
        End Get
    End Property

    Private Function CanExecuteAutoScheduleAction() As Boolean
        Select Case _AutoScheduleStatus
            Case AutoScheduleStatusEnum.Off, AutoScheduleStatusEnum.Cancelled
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' In Pending, marks the run Cancelled and cancels its token, which ends the countdown delay in
    ''' CheckScheduleAheadAsync. In Running, the scheduler is not interrupted; the press only
    ''' displays the docked progress bar, once per run.
    ''' </summary>
    Private Sub ExecuteAutoScheduleAction()
        Select Case _AutoScheduleStatus
            Case AutoScheduleStatusEnum.Pending
                AutoScheduleStatus = AutoScheduleStatusEnum.Cancelled
                AutoScheduleAheadCTS?.Cancel()
            Case AutoScheduleStatusEnum.Running
                If Not _IsAutoSchedulingProgressVisible Then
                    _IsAutoSchedulingProgressVisible = True
                    If AppCallback IsNot Nothing Then
                        AppCallback.DisplayDockedProgressBar(Me, _AutoSchedulingProgress)
                    End If
                End If
        End Select
    End Sub
#End Region

    Private WithEvents _Ocp As OcpConnection
    ''' <summary>
    ''' Assigning a connection replays its current status through the status handler, so the Ocp
    ''' lights match at once; WithEvents then keeps them in step.
    ''' </summary>
    Public Property Ocp() As OcpConnection
        Get
            Return _Ocp
        End Get
        Set(ByVal value As OcpConnection)
            If _Ocp Is Nothing OrElse Not _Ocp.Equals(value) Then
                _Ocp = value
                If _Ocp IsNot Nothing Then _Ocp_StatusChangedEvent(_Ocp, _Ocp.Status)
                NotifyPropertyChanged("Ocp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Confirmed lights only for the Confirmed status and Connected only for HelloReceived; every
    ''' other status turns both off. With no Ocp-type lines, no hardware calls are made.
    ''' </summary>
    Private Sub _Ocp_StatusChangedEvent(sender As MyriadNetConnectionBase, newStatus As MyriadNetConnectionBase.StatusEnum) Handles _Ocp.StatusChangedEvent
        If HardwareManager IsNot Nothing Then
            Dim otherLines As List(Of Hardware.HardwareManagerBase.LineAssignment) =
                (From l As Hardware.HardwareManagerBase.LineAssignment In HardwareManager.LineAssignments
                    Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.OCP
                    Select l).ToList
            If otherLines.Count > 0 Then
                SetOcpHardwareLineStates(otherLines, Hardware.OCPStatus.DisplayEnum.Confirmed, If(newStatus = MyriadNetConnectionBase.StatusEnum.Confirmed, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
                SetOcpHardwareLineStates(otherLines, Hardware.OCPStatus.DisplayEnum.Connected, If(newStatus = MyriadNetConnectionBase.StatusEnum.HelloReceived, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a line only when its assignment is an OCPStatus for the requested display and its
    ''' cached state differs, passing a one-second timespan. Pulsing is sent but not cached, so the
    ''' cache keeps the earlier state and a later identical Pulsing request is sent again.
    ''' </summary>
    Private Sub SetOcpHardwareLineStates(lines As List(Of Hardware.HardwareManagerBase.LineAssignment), display As Hardware.OCPStatus.DisplayEnum, newState As Global.HardwareLineStateEnum)
        If lines IsNot Nothing AndAlso lines.Count <> 0 AndAlso HardwareManager IsNot Nothing Then
            Dim line As Hardware.HardwareManagerBase.LineAssignment
            For Each line In lines
                Dim status As Hardware.OCPStatus = TryCast(line.Assignment, Hardware.OCPStatus)
                If status IsNot Nothing AndAlso status.Display = display And line.State <> newState Then
                    HardwareManager.SetHardwareLine(line.Address, newState, TimeSpan.FromSeconds(1), "SetOcpHardwareLineStates")
                    If newState <> HardwareLineStateEnum.Pulsing Then
                        line.State = newState
                    End If
                End If
            Next
        End If
    End Sub

    Private WithEvents _Network As MyriadNetConnection
    ''' <summary>
    ''' Replays the status on assignment, as the Ocp setter does, for lines of the Network type.
    ''' </summary>
    Public Property Network() As MyriadNetConnection
        Get
            Return _Network
        End Get
        Set(ByVal value As MyriadNetConnection)
            If _Network Is Nothing OrElse Not _Network.Equals(value) Then
                _Network = value
                If _Network IsNot Nothing Then
                    _Network_StatusChangedEvent(_Network, _Network.Status)
                End If
                NotifyPropertyChanged("Network")
            End If
        End Set
    End Property

    Private Sub _Network_StatusChangedEvent(sender As MyriadNetConnectionBase, newStatus As MyriadNetConnectionBase.StatusEnum) Handles _Network.StatusChangedEvent
        If HardwareManager IsNot Nothing Then
            Dim otherLines As List(Of Hardware.HardwareManagerBase.LineAssignment) =
                (From l As Hardware.HardwareManagerBase.LineAssignment In HardwareManager.LineAssignments
                    Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Network
                    Select l).ToList
            If otherLines.Count > 0 Then
                SetMyriadNetworkHardwareLineStates(otherLines, Hardware.MyriadNetworkStatus.DisplayEnum.Confirmed, If(newStatus = MyriadNetConnectionBase.StatusEnum.Confirmed, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
                SetMyriadNetworkHardwareLineStates(otherLines, Hardware.MyriadNetworkStatus.DisplayEnum.Connected, If(newStatus = MyriadNetConnectionBase.StatusEnum.HelloReceived, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores split-group information received over the network for this station, and only when the
    ''' database is the concrete MyriadDatabase type. As an Async Sub handler, it returns to the
    ''' raiser before the write finishes.
    ''' </summary>
    Private Async Sub _Network_SplitGroupsInformation(sender As MyriadNetworkBase, e As MyriadNetworkBase.SplitGroupInfoEventArgs) Handles _Network.SplitGroupsInformation
        If MyriadDatabase IsNot Nothing AndAlso StationInfo IsNot Nothing AndAlso TypeOf MyriadDatabase Is MyriadDatabase Then
            Await DirectCast(MyriadDatabase, MyriadDatabase).WriteSplitGroupsAsync(StationInfo.StationId, e.GroupInfos, e.AllGroupsIncluded, False)
        End If
    End Sub

    ''' <summary>
    ''' Same rule as SetOcpHardwareLineStates, matched against MyriadNetworkStatus assignments.
    ''' </summary>
    Private Sub SetMyriadNetworkHardwareLineStates(lines As List(Of Hardware.HardwareManagerBase.LineAssignment), display As Hardware.MyriadNetworkStatus.DisplayEnum, newState As Global.HardwareLineStateEnum)
        If lines IsNot Nothing AndAlso lines.Count <> 0 AndAlso HardwareManager IsNot Nothing Then
            Dim line As Hardware.HardwareManagerBase.LineAssignment
            For Each line In lines
                Dim status As Hardware.MyriadNetworkStatus = TryCast(line.Assignment, Hardware.MyriadNetworkStatus)
                If status IsNot Nothing AndAlso status.Display = display And line.State <> newState Then
                    HardwareManager.SetHardwareLine(line.Address, newState, TimeSpan.FromSeconds(1), "SetMyriadNetworkHardwareLineStates")
                    If newState <> HardwareLineStateEnum.Pulsing Then
                        line.State = newState
                    End If
                End If
            Next
        End If
    End Sub

    Private _ServiceHost As PlayoutSvcHost
    ''' <summary>
    ''' Mirror of the hand-off in the Qae setter, so the engine reaches the host whichever of the
    ''' two is assigned first.
    ''' </summary>
    Public Property ServiceHost() As PlayoutSvcHost
        Get
            Return _ServiceHost
        End Get
        Set(value As PlayoutSvcHost)
            If _ServiceHost Is Nothing OrElse Not _ServiceHost.Equals(value) Then
                _ServiceHost = value
                If _Qae IsNot Nothing Then
                    If _ServiceHost IsNot Nothing AndAlso _ServiceHost.Qae Is Nothing Then
                        _ServiceHost.Qae = Qae
                    End If
                End If
                NotifyPropertyChanged("ServiceHost")
            End If
        End Set
    End Property


    Private WithEvents _OnAir As OnAirControl
    ''' <summary>
    ''' Normally assigned from the log's OnAirControl by the MyriadLog setter. The status is
    ''' replayed on assignment, so the on-air lights and the schedule-ahead reset take effect
    ''' immediately.
    ''' </summary>
    Public Property OnAir() As OnAirControl
        Get
            Return _OnAir
        End Get
        Set(ByVal value As OnAirControl)
            If _OnAir Is Nothing OrElse Not _OnAir.Equals(value) Then
                _OnAir = value
                If _OnAir IsNot Nothing Then
                    _OnAir_StatusChangedEvent(_OnAir, _OnAir.Status)
                End If
                NotifyPropertyChanged("OnAir")
            End If
        End Set
    End Property

    Private Sub _OnAir_IsControlRequestedChangedEvent(sender As OnAirControl) Handles _OnAir.IsControlRequestedChangedEvent
        ' Logs a directory event only when a request becomes active, not when it clears. The
        ' station name falls back to an empty string when no station is set.
        If _DirectoryDatabase IsNot Nothing AndAlso sender.IsControlRequested Then
            _DirectoryDatabase.AddEventAsync(
                New EventItem(2001,
                              101,
                              If(StationInfo?.StationName, ""),
                              EventItem.DirectoryEventStatusEnum.Normal))
        End If
    End Sub

    Private Sub _OnAir_IsControllerChangedEvent(sender As OnAirControl) Handles _OnAir.IsControllerChangedEvent
        If DirectoryDatabase IsNot Nothing Then
            ' Logs on both transitions, choosing 103 or 104 by whether this station is now the
            ' controller.
            DirectoryDatabase.AddEventAsync(New EventItem(2001,
                                                          If(sender.IsController, 103, 104),
                                                          If(StationInfo?.StationName, ""),
                                                          EventItem.DirectoryEventStatusEnum.Normal))
        End If
    End Sub

    Private Sub _OnAir_StatusChangedEvent(sender As OnAirControl, newStatus As OnAirControl.StatusEnum) Handles _OnAir.StatusChangedEvent
        ' Gaining control clears the schedule-ahead due time, so the new controller checks on its
        ' next tick instead of waiting for the next hour. Lights: Confirmed when controlled,
        ' Connected when requested, and both off otherwise.
        If newStatus = OnAirControl.StatusEnum.controlled Then
            ResetScheduleAheadNextCheckDue()
        End If

        If HardwareManager IsNot Nothing Then
            Dim otherLines As List(Of Hardware.HardwareManagerBase.LineAssignment) =
                (From l As Hardware.HardwareManagerBase.LineAssignment In HardwareManager.LineAssignments
                 Where l.Assignment.AssignmentType = Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Onair
                 Select l).ToList
            If otherLines.Count > 0 Then
                SetOnAirHardwareLineStates(otherLines, Hardware.OACStatus.DisplayEnum.Confirmed, If(newStatus = OnAirControl.StatusEnum.controlled, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
                SetOnAirHardwareLineStates(otherLines, Hardware.OACStatus.DisplayEnum.Connected, If(newStatus = OnAirControl.StatusEnum.requested, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the other line setters, matched against OACStatus assignments.
    ''' </summary>
    Private Sub SetOnAirHardwareLineStates(lines As List(Of Hardware.HardwareManagerBase.LineAssignment), display As Hardware.OACStatus.DisplayEnum, newState As Global.HardwareLineStateEnum)
        If lines IsNot Nothing AndAlso lines.Count <> 0 AndAlso HardwareManager IsNot Nothing Then
            Dim line As Hardware.HardwareManagerBase.LineAssignment
            For Each line In lines
                Dim status As Hardware.OACStatus = TryCast(line.Assignment, Hardware.OACStatus)
                If status IsNot Nothing AndAlso status.Display = display And line.State <> newState Then
                    HardwareManager.SetHardwareLine(line.Address, newState, TimeSpan.FromSeconds(1), "SetOnAirHardwareLineStates")
                    If newState <> HardwareLineStateEnum.Pulsing Then
                        line.State = newState
                    End If
                End If
            Next
        End If
    End Sub

    Private WithEvents _HardwareManager As Hardware.HardwareManager
    ''' <summary>
    ''' WithEvents, so replacing the manager moves the line event handlers. Assigning it redraws no
    ''' status lights; they are drawn on the next status or mode event.
    ''' </summary>
    Public Property HardwareManager() As Hardware.HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(ByVal value As Hardware.HardwareManager)
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    Private Sub _HardwareManager_LineEvent(sender As Hardware.HardwareManager, lineAssignment As Hardware.HardwareManagerBase.LineAssignment, ev As GaldeLio.HardwareServiceCore5.HardwareEvent) Handles _HardwareManager.LineEvent
        ' Direct hardware lines and other-device lines both feed ProcessHwLineEvent with their
        ' assignment and on/off level.
        ProcessHwLineEvent(lineAssignment.Assignment, ev.IsOn)
    End Sub

    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As Hardware.HardwareManagerBase, e As Hardware.HardwareManager.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        ProcessHwLineEvent(e.Assignment, e.IsOn)
    End Sub

    ''' <summary>
    ''' Maps a hardware line to an action by assignment type. Off edges are acted on only when the
    ''' assignment has a clear action. Most actions then run the same way for both edges. The segue
    ''' editor start and the on-air toggle read isOn to choose between opening and closing, or
    ''' between requesting and releasing.
    ''' </summary>
    Private Sub ProcessHwLineEvent(assignment As Hardware.LineAssignmentBase, isOn As Boolean)
        If isOn OrElse assignment.HasClearAction Then
            Select Case assignment.AssignmentType
                Case Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Log
                    If Qae IsNot Nothing Then
                        Dim currentQae As QnxtAudioEngine = Me.Qae
                        ' A missing log view skips only the view commands; Start and Stop still
                        ' reach the engine.
                        Dim lv As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
                        With DirectCast(assignment, Hardware.LogControl)
                            Select Case .Action
                                Case Hardware.LogControl.ActionEnum.JumpToNow
                                    If lv IsNot Nothing Then
                                        lv.JumpToNowCommand.Execute(PlayoutCoreShared.DelegateCommandCallerTypeEnum.Hardware)
                                    End If
                                Case Hardware.LogControl.ActionEnum.SoftDeleteRestore
                                    If lv IsNot Nothing Then
                                        lv.SoftDeleteRestoreItemCommand.Execute(lv.VisibleLogViewItems.HighlitItem)
                                    End If
                                Case Hardware.LogControl.ActionEnum.Start
                                    ' Start puts the engine into Auto mode and Stop puts it into
                                    ' Standby, both through its change-mode command.
                                    currentQae.ChangeModeCommand.Execute(DbCoreShared.QaeModeEnum.Auto)
                                Case Hardware.LogControl.ActionEnum.Stop
                                    currentQae.ChangeModeCommand.Execute(DbCoreShared.QaeModeEnum.Standby)
                            End Select

                        End With
                    End If
                Case Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Dashboard
                    If Qae IsNot Nothing Then
                        With DirectCast(assignment, Hardware.DashboardControl)
                            ' Passes -1 as the station when the assignment is not tied to a
                            ' station id.
                            Dim stationId As Integer = If(.UseStationId, .StationId, -1)
                            Dim dash As DashboardView = My.Application.GetFirstViewTileOfType(Of DashboardView)(stationId)
                            If dash IsNot Nothing Then
                                Select Case .Action
                                    Case Hardware.DashboardControl.ActionEnum.ToggleSmartInfo
                                        Try
                                            ' ItemNumber is one-based, so item 1 maps to index 0.
                                            ' A number beyond the active items throws and ends in
                                            ' the Catch.
                                            Dim itemVm As QaeLogItemViewModel = dash.ViewModel.ActiveItemsViewModels(.ItemNumber - 1)
                                            DispatchService.Invoke(Sub() dash.ShowInSmartInfoCommand.Execute(itemVm))
                                        Catch ex As Exception
                                            'This can fail if there are no videos in the list
                                        End Try
                                End Select
                            End If
                        End With
                    End If
                Case Hardware.HardwareManagerBase.LineAssignmentTypeEnum.Segueing
                    If Qae IsNot Nothing Then
                        Dim currentQae As QnxtAudioEngine = Me.Qae
                        Dim lv As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
                        With DirectCast(assignment, Hardware.SegEditorControl)
                            Select Case .Action
                                Case Hardware.SegEditorControl.ActionEnum.EditorStart
                                    ' Window lookups and commands run through
                                    ' DispatchService.InvokeAsync because they touch application
                                    ' windows. For EditorStart, an on edge opens the editor for
                                    ' the highlighted log item unless one is already open, and an
                                    ' off edge closes any open editor.
                                    DispatchService.InvokeAsync(Sub()
                                                                    Try
                                                                        If isOn Then
                                                                            Dim browser As SegueEditorWindow = My.Application.Windows.Cast(Of Object)().Where(Function(w As Object) TypeOf (w) Is SegueEditorWindow).FirstOrDefault
                                                                            If browser Is Nothing AndAlso lv IsNot Nothing Then
                                                                                lv.SegEditCommand.Execute(lv.VisibleLogViewItems.HighlitItem)
                                                                            End If
                                                                        Else
                                                                            Dim browser As SegueEditorWindow = My.Application.Windows.Cast(Of Object)().Where(Function(w As Object) TypeOf (w) Is SegueEditorWindow).FirstOrDefault
                                                                            If browser IsNot Nothing Then
                                                                                browser.Close()
                                                                            End If
                                                                        End If
                                                                    Catch ex As Exception

                                                                    End Try
                                                                End Sub)
                                Case Hardware.SegEditorControl.ActionEnum.EditorToggle
                                    ' The toggle ignores the on/off level: it closes an open
                                    ' editor, or opens one for the highlighted item when none is
                                    ' open.
                                    DispatchService.InvokeAsync(Sub()
                                                                    Try
                                                                        Dim browser As SegueEditorWindow = My.Application.Windows.Cast(Of Object)().Where(Function(w As Object) TypeOf (w) Is SegueEditorWindow).FirstOrDefault
                                                                        If browser Is Nothing Then
                                                                            browser = My.Application.Windows.Cast(Of Object)().Where(Function(w As Object) TypeOf (w) Is SegueEditorWindow).FirstOrDefault
                                                                            If browser Is Nothing AndAlso lv IsNot Nothing Then
                                                                                lv.SegEditCommand.Execute(lv.VisibleLogViewItems.HighlitItem)
                                                                            End If
                                                                        ElseIf browser IsNot Nothing Then
                                                                            browser.Close()
                                                                        End If
                                                                    Catch ex As Exception

                                                                    End Try
                                                                End Sub)
                                Case Hardware.SegEditorControl.ActionEnum.SegueEdit
                                    DispatchService.InvokeAsync(Sub()
                                                                    Try
                                                                        ' Runs the open editor's primary action; nothing
                                                                        ' happens when no editor is open.
                                                                        Dim browser As SegueEditorWindow = My.Application.Windows.Cast(Of Object)().Where(Function(w As Object) TypeOf (w) Is SegueEditorWindow).FirstOrDefault
                                                                        If browser IsNot Nothing Then
                                                                            browser.SegEditView.SegueEditor.PrimaryActionCommand.Execute()
                                                                        End If
                                                                    Catch ex As Exception

                                                                    End Try
                                                                End Sub)
                            End Select
                        End With
                    End If
                Case Hardware.HardwareManagerBase.LineAssignmentTypeEnum.QAE
                    If Qae IsNot Nothing Then
                        With Qae
                            ' Item actions target the first active item, which is Nothing when the
                            ' engine has no active items.
                            Dim firstItem As QaeBaseItem = .ActiveItems.QaeItems.FirstOrDefault
                            Select Case DirectCast(assignment, Hardware.QaeControl).Action
                                Case Hardware.QaeControl.ActionEnum.ButtonGo
                                    .GoPressed(QnxtAudioEngine.QaeGoReasonEnum.Hardware_GO_line)

                                Case Hardware.QaeControl.ActionEnum.CrossFade


                                Case Hardware.QaeControl.ActionEnum.MicMute


                                Case Hardware.QaeControl.ActionEnum.Dump
                                    .DumpItemCommand.Execute(firstItem)

                                Case Hardware.QaeControl.ActionEnum.Replay
                                    .ToggleItemChainTypeCommand.Execute(firstItem)
                                Case Hardware.QaeControl.ActionEnum.PauseToggle
                                    ' Only a pausable item toggles; a Nothing first item is
                                    ' skipped.
                                    If firstItem IsNot Nothing AndAlso firstItem.IsPausable Then
                                        firstItem.TogglePlayPause()
                                    End If

                                Case Hardware.QaeControl.ActionEnum.ModeToggle
                                    .ToggleModeCommand.Execute()

                                Case Hardware.QaeControl.ActionEnum.ModePause
                                    .ChangeModeCommand.Execute(DbCoreShared.QaeModeEnum.Pause)

                                Case Hardware.QaeControl.ActionEnum.ModeGo
                                    .ChangeModeCommand.Execute(DbCoreShared.QaeModeEnum.Go)

                                Case Hardware.QaeControl.ActionEnum.ModeOff
                                    ' ModeOff reaches standby through ChangeToStandbyMode with the
                                    ' stop-all reason, not through the change-mode command.
                                    .ChangeToStandbyMode(IQae.ChangeModeReasonEnum.StopAllCommand, True)

                                Case Hardware.QaeControl.ActionEnum.ModeSegEd
                                    .ChangeModeCommand.Execute(DbCoreShared.QaeModeEnum.Seg_Ed)

                                Case Hardware.QaeControl.ActionEnum.SkipTalk
                                Case Hardware.QaeControl.ActionEnum.ModeStop


                            End Select
                        End With

                    End If
                Case Hardware.HardwareManagerBase.LineAssignmentTypeEnum.OAC
                    If OnAir IsNot Nothing Then
                        With DirectCast(assignment, Hardware.OACControl)
                            Select Case .Action
                                Case Hardware.OACControl.ActionEnum.Request
                                    ' The request is skipped when this station already holds
                                    ' control; the metric is tracked either way.
                                    _MetricsWatcher.TrackEvent("OACControl.RequestControl")
                                    If Not OnAir.IsController Then
                                        OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.Button_on_console, False)
                                    End If
                                Case Hardware.OACControl.ActionEnum.Release
                                    _MetricsWatcher.TrackEvent("OACControl.ReleaseControl")
                                    ' Release is sent for any status other than released,
                                    ' including a pending request.
                                    If OnAir.Status <> OnAirControl.StatusEnum.released Then
                                        OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.Button_on_console, False)
                                    End If
                                Case Hardware.OACControl.ActionEnum.RequestReleaseToggle
                                    ' Latching toggle: the on edge requests control only from
                                    ' released, and the off edge releases unless control is
                                    ' already released. The current status is recorded with the
                                    ' metric.
                                    _MetricsWatcher.TrackEvent("OACControl.LatchingRequestReleaseControl", GetPropertiesFromPairsArray("currentStatus", OnAir.Status.ToString), Nothing)
                                    If isOn Then
                                        If OnAir.Status = OnAirControl.StatusEnum.released Then
                                            OnAir.RequestOnAirControl(OnAirControl.RequestReasonEnum.Button_on_console, False)
                                        End If
                                    Else
                                        If OnAir.Status <> OnAirControl.StatusEnum.released Then
                                            OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.Button_on_console, False)
                                        End If
                                    End If
                            End Select
                        End With
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Applies one display's state to every QaeStatus line whose station id is -1 or matches this
    ''' station. Direct lines use the cached state, with Pulsing left uncached as in the other
    ''' setters. Other-device lines compare against the device's own state through GetState and
    ''' cache nothing here. StationInfo must be set whenever a QaeStatus line exists.
    ''' </summary>
    Private Sub SetQaeHardwareLineStates(lines As List(Of Hardware.HardwareManagerBase.LineAssignment), otherLines As List(Of Hardware.OtherDeviceBase.StatusDisplayLine), [display] As Hardware.QaeStatus.DisplayEnum, newState As Global.HardwareLineStateEnum)
        If lines IsNot Nothing Then
            Dim line As Hardware.HardwareManagerBase.LineAssignment
            For Each line In lines
                Dim status As Hardware.QaeStatus = TryCast(line.Assignment, Hardware.QaeStatus)
                If status IsNot Nothing AndAlso (status.StationId = -1 Or status.StationId = StationInfo.StationId) AndAlso status.Display = [display] AndAlso line.State <> newState Then
                    _HardwareManager.SetHardwareLine(line.Address, newState, TimeSpan.FromSeconds(1), "SetQaeHardwareLineStates")
                    If newState <> HardwareLineStateEnum.Pulsing Then
                        line.State = newState
                    End If
                End If
            Next
        End If
        If otherLines IsNot Nothing Then
            Dim l As Hardware.OtherDeviceBase.StatusDisplayLine
            For Each l In otherLines
                Dim status As Hardware.QaeStatus = TryCast(l.Assignment, Hardware.QaeStatus)
                If status IsNot Nothing Then
                    If (status.StationId = -1 Or status.StationId = StationInfo.StationId) AndAlso status.Display = [display] And
                                l.DeviceLine.GetState(l.DisplayReference) <> newState Then
                        l.SetState(newState, TimeSpan.FromSeconds(1), "SetQaeHardwareLineStates")
                    End If
                End If
            Next
        End If
    End Sub

    Private _DirectoryDatabase As DirectoryDatabase
    ''' <summary>
    ''' When Nothing, on-air request and controller changes are not logged.
    ''' </summary>
    Public Property DirectoryDatabase() As DirectoryDatabase
        Get
            Return _DirectoryDatabase
        End Get
        Set(value As DirectoryDatabase)
            If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
                _DirectoryDatabase = value
                NotifyPropertyChanged("DirectoryDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order matters. The callback, database and station are set first, then the log, which also
    ''' sets OnAir and replays its status. HardwareManager is set after that replay, so no on-air
    ''' lights are drawn during construction. No log is loaded when the database or the station is
    ''' Nothing. Qae, ServiceHost, Ocp and Network are not set here.
    ''' </summary>
    Public Sub New(database As MyriadDatabaseBase, station As StationInfo, mediaEngine As MediaEngine, hardware As Hardware.HardwareManagerBase, directory As DirectoryDatabase, appCallback As IAppCallback, silentMode As Boolean)
        Me.AppCallback = appCallback
        Me.MyriadDatabase = database
        Me.StationInfo = station
        Me.MediaEngine = mediaEngine
        If database IsNot Nothing AndAlso station IsNot Nothing Then Me.MyriadLog = database.GetSharedPlayoutLog(station.StationId, silentMode)
        Me.HardwareManager = hardware
        Me.DirectoryDatabase = directory
    End Sub

    ''' <summary>
    ''' Clearing MyriadDatabase first also clears the log, OnAir and Qae, detaching their handlers.
    ''' Listeners are shut down only when the host's MultiStationId is zero or more; the host
    ''' reference is dropped either way.
    ''' </summary>
    Public Sub CloseConnections()
        MyriadDatabase = Nothing
        HardwareManager = Nothing
        If ServiceHost IsNot Nothing Then
            If ServiceHost.MultiStationId >= 0 Then
                ServiceHost.ShutdownListeners()
            End If
            ServiceHost = Nothing
        End If
        Network = Nothing
        Ocp = Nothing
        DirectoryDatabase = Nothing
    End Sub

    ''' <summary>
    ''' Falls back to the base Object text, the type name, when no station is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        If StationInfo Is Nothing Then
            Return MyBase.ToString()
        Else
            Return StationInfo.ToString()
        End If
    End Function

    ''' <summary>
    ''' Single-slot gate for CheckScheduleAheadAsync. It is taken with a zero timeout, so an
    ''' overlapping call returns at once instead of queueing, and it is released only in the finally
    ''' block of the work section.
    ''' </summary>
    Private ReadOnly CheckScheduleAheadActive As New SemaphoreSlim(1)

    ''' <summary>
    ''' Token source of the current run; a newer run cancels it, and so does the action command
    ''' while the status is Pending.
    ''' </summary>
    Private AutoScheduleAheadCTS As CancellationTokenSource
    ''' <summary>
    ''' Exits taken before the gate is acquired leave the status and the semaphore untouched. Once
    ''' the gate is taken, every exit, whether early return, cancellation or exception, passes
    ''' through the finally block, which releases the progress bar, resets the status to Off and
    ''' frees the gate.
    ''' </summary>
    Private Async Sub CheckScheduleAheadAsync()
        Dim mode As DebugMode = DebugMode.Normal
        ___BRDebug.EnterMethod2(mode, "")
        If Qae Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No Qae, exiting")
            Exit Sub
        End If
        If OnAir Is Nothing OrElse Not OnAir.IsController Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Not on-air controller")
            Exit Sub
        End If

        Dim playoutLog = TryCast(Me.MyriadLog, MyriadLog)
        If playoutLog?.StationSettings?.Scheduling Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No settings, exiting")
            Exit Sub
        End If

        ' Start of the current local hour, expressed in UTC; for example, at 14:37 local the range
        ' starts at 14:00 local. A running engine already in a later hour moves the start to that
        ' hour.
        Dim fromDateTime As Date = Date.Now.Date.AddHours(Date.Now.Hour).ToUniversalTime()
        If Qae.QaeState.IsRunning Then
            Dim qaeCurrentHourDateTime As Date = Qae.QaeState.CurrentHourDateTimeUtc
            If qaeCurrentHourDateTime > fromDateTime Then
                fromDateTime = qaeCurrentHourDateTime
            End If
        End If

        Dim toDateTime As Date
        ' End of the range, inclusive. nextHour adds one hour, today gives 23:00 local on the
        ' following day, thisWeek gives 23:00 local seven days on, and any other value is a count
        ' of hours. Example: from 14:00 local with today, the end is 23:00 local tomorrow.
        Select Case playoutLog.StationSettings.Scheduling.AutoScheduleHoursAhead
            Case StationSettings.AutoScheduleHoursEnum.none
                ___BRDebug.ExitMethod2(DebugMode.Normal, "Schedule Ahead is set to Just In Time, no work to do")
                Exit Sub
            Case StationSettings.AutoScheduleHoursEnum.nextHour
                toDateTime = fromDateTime.AddHours(1)
            Case StationSettings.AutoScheduleHoursEnum.today
                toDateTime = fromDateTime.ToLocalTime.Date.AddDays(1).AddHours(23).ToUniversalTime
            Case StationSettings.AutoScheduleHoursEnum.thisWeek
                toDateTime = fromDateTime.ToLocalTime.Date.AddDays(7).AddHours(23).ToUniversalTime
            Case Else
                toDateTime = fromDateTime.AddHours(CInt(playoutLog.StationSettings.Scheduling.AutoScheduleHoursAhead))
        End Select

        ' A running engine already at or past the end hour leaves nothing ahead to build, so the
        ' next check moves to the next hour.
        If Qae.QaeState.IsRunning AndAlso toDateTime <= Qae.QaeState.CurrentHourDateTimeUtc Then
            UpdateScheduleAheadNextCheckDue()
            ___BRDebug.ExitMethod2(DebugMode.Normal, "log is already passed the end date")
            Exit Sub
        End If

        Try
            ' The zero timeout tests the gate without waiting; a second run returns here while the
            ' first one holds it.
            If Not Await CheckScheduleAheadActive.WaitAsync(TimeSpan.Zero) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "CheckScheduleAhead already Running, exiting,")
                Exit Sub
            End If
        Catch ex As Exception
            'Nop / ignore this - function already running is not critical at all
        End Try

        'Get a list of all the existing LogSections succeeding StartDate.
        '  Check each hour elapses in sequence - increments by exactly 1 hour - if not, return the first hour that doesn't
        'Return first existing LogSection where AdvertsMerged is false
        Try
            'Prepare the local variables
            Dim existingHoursList As List(Of ILog.HourStartItem)

            ' An earlier run's token is cancelled before the new source replaces it, so only the
            ' newest run keeps a live token.
            If AutoScheduleAheadCTS IsNot Nothing Then
                AutoScheduleAheadCTS.Cancel()
                AutoScheduleAheadCTS = Nothing
            End If
            AutoScheduleAheadCTS = New CancellationTokenSource
            Dim token As CancellationToken = AutoScheduleAheadCTS.Token

            Dim nextFromDateTime As Nullable(Of Date)
            ' Reads hour-start records for the whole range. A Nothing result or a cancellation
            ' ends the run through the finally block.
            existingHoursList = Await playoutLog.ReadHourStartItemsAsync(fromDateTime, toDateTime, token, True)
            If existingHoursList Is Nothing Then
                ___BRDebug.Append("Failed to read any hour start info from the database", DebugMode.Normal, DebugIndent.None)
                Exit Sub
            ElseIf token.IsCancellationRequested Then
                ___BRDebug.Append("Cancelled after reading existing hours", DebugMode.Normal, DebugIndent.None)
                Exit Sub
            Else
                ' Walks forward hour by hour, end included, stopping at the first hour that has no
                ' record or, when advert import is enabled, whose adverts are not merged. Example:
                ' a range of 14:00 to 20:00 with records for every hour except 16:00 and 19:00
                ' gives a start of 16:00.
                Dim iFromDateTime As Date = fromDateTime, existingHour As ILog.HourStartItem
                Do While iFromDateTime <= toDateTime
                    existingHour = existingHoursList.FirstOrDefault(Function(i As ILog.HourStartItem) i.HourStartDateTimeUtc = iFromDateTime)
                    If existingHour Is Nothing Then
                        nextFromDateTime = iFromDateTime
                        Exit Do
                    ElseIf playoutLog.StationSettings.AdvertLogs.IsImportEnabled AndAlso Not existingHour.AdvertsMerged Then
                        nextFromDateTime = iFromDateTime
                        Exit Do
                    Else
                        iFromDateTime += TimeSpan.FromHours(1)
                    End If
                Loop

                If Not nextFromDateTime.HasValue Then
                    UpdateScheduleAheadNextCheckDue()
                    ___BRDebug.Append("All hours available, all finished", DebugMode.Normal, DebugIndent.None)
                    Exit Sub
                End If

                Dim nextToDateTime As Nullable(Of Date)
                ' Walks back from the end with the same test to find the last such hour. In the
                ' same example the end is 19:00, so the existing 17:00 and 18:00 also fall inside
                ' the range passed to the scheduler.
                iFromDateTime = toDateTime
                Do While iFromDateTime >= fromDateTime
                    existingHour = existingHoursList.FirstOrDefault(Function(i As ILog.HourStartItem) i.HourStartDateTimeUtc = iFromDateTime)
                    If existingHour Is Nothing Then
                        nextToDateTime = iFromDateTime
                        Exit Do
                    ElseIf playoutLog.StationSettings.AdvertLogs.IsImportEnabled AndAlso Not existingHour.AdvertsMerged Then
                        nextToDateTime = iFromDateTime
                        Exit Do
                    Else
                        iFromDateTime -= TimeSpan.FromHours(1)
                    End If
                Loop

                If Not nextToDateTime.HasValue Then
                    UpdateScheduleAheadNextCheckDue()
                    ___BRDebug.Append("All hours available, all finished", DebugMode.Normal, DebugIndent.None)
                    Exit Sub
                End If

                ' Countdown before scheduling: Pending enables the cancel action, and the caption
                ' is refreshed every 0.2 seconds until ten seconds have passed.
                AutoScheduleStartCountDownCaption = ""
                AutoScheduleStatus = AutoScheduleStatusEnum.Pending
                Dim startAutoScheduleAfterUtc As Date = Date.UtcNow.AddSeconds(10)

                Do While Date.UtcNow <= startAutoScheduleAfterUtc
                    Try
                        AutoScheduleStartCountDownCaption = ModGeneral.RoundUpToSecond(startAutoScheduleAfterUtc - Date.UtcNow).TotalSeconds.ToString
                        ' Cancelling the token ends the delay with TaskCanceledException, and the
                        ' run exits through the finally block. Other exceptions are ignored and
                        ' the countdown continues.
                        Await Task.Delay(TimeSpan.FromSeconds(0.2), token)
                    Catch exCancel As Tasks.TaskCanceledException
                        ___BRDebug.Append("Waiting cancelled, exiting,", DebugMode.Normal, DebugIndent.None)
                        Exit Sub
                    Catch ex As Exception

                    End Try
                Loop

                AutoScheduleStatus = AutoScheduleStatusEnum.Running
                ' The progress bar is requested here but not displayed; ExecuteAutoScheduleAction
                ' displays it if the action is pressed while the run is in Running.
                _IsAutoSchedulingProgressVisible = False
                If AppCallback IsNot Nothing Then
                    _AutoSchedulingProgress = AppCallback.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.Default)
                    _AutoSchedulingProgress.ShowSuccess = True
                    _AutoSchedulingProgress.MultiLineCaption = String.Format("Scheduling {0} to {1}",
                                                                             nextFromDateTime.Value.ToLocalTime.ToString("g"),
                                                                             nextToDateTime.Value.ToLocalTime.ToString("g"))
                End If
                ' The scheduler works on the engine's station over the first and last hours found,
                ' in silent mode, reporting to the progress bar, which stays Nothing when there is
                ' no AppCallback.
                Dim scheduler As New GaldeLio.MyriadDatabaseCore5.AutoSchedule(_MyriadDatabase, Qae.StationId)
                Dim params As New AutoScheduleParams(Me, nextFromDateTime.Value, nextToDateTime.Value, AutoScheduleParams.ReasonEnum.PlayoutStart, Nothing) With {
                            .Progress = _AutoSchedulingProgress,
                            .SilentMode = True
                        }
                Dim autoScheduleResult As Boolean = False
                autoScheduleResult = Await scheduler.AutoScheduleAsync(params)
                ' Only a successful run defers the next check to the next hour. After a failure
                ' the due time is left as it was, so a later tick in the window may try again.
                If autoScheduleResult Then UpdateScheduleAheadNextCheckDue()
                _MetricsWatcher.TrackEvent("CheckScheduleAhead", GetPropertiesFromPairsArray("Success", autoScheduleResult.ToString), Nothing)
            End If
        Catch ex As Exception

        Finally
            ' Runs for every exit after the gate was taken: the cancel button disables, the
            ' caption clears, and the next run can acquire the gate.
            If _AutoSchedulingProgress IsNot Nothing Then
                AppCallback?.ReleaseDockedProgressBar(Me, _AutoSchedulingProgress)
                _AutoSchedulingProgress = Nothing
            End If

            _IsAutoSchedulingProgressVisible = False
            AutoScheduleStatus = AutoScheduleStatusEnum.Off
            AutoScheduleStartCountDownCaption = ""
            CheckScheduleAheadActive.Release()
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try
    End Sub


End Class

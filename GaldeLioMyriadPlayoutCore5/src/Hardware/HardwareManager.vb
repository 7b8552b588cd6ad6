Imports GaldeLio.MyriadMediaEngineCore5

Namespace Hardware

    ''' <summary>
    ''' The playout's hardware: the Hardware Service's lines (see HardwareManagerBase), raised as
    ''' LineEvent, and the playout's other devices (such as X-keys keypads), whose triggered
    ''' assignments are raised as OtherDeviceLineEvent.
    ''' </summary>
    Public Class HardwareManager
        Inherits HardwareManagerBase

        ''' <summary>
        ''' An other device's line: the assignment it triggered, whether it is now on, and where it
        ''' came from (the device's name for the line).
        ''' </summary>
        Public Class OtherDeviceLineEventArgs
            Inherits EventArgs

            Public Sub New(assignment As LineAssignmentBase, isOn As Boolean, sourceReference As String)
                Me.Assignment = assignment
                Me.IsOn = isOn
                Me.SourceReference = sourceReference
            End Sub

            Public ReadOnly Property Assignment As LineAssignmentBase
            Public ReadOnly Property IsOn As Boolean
            Public ReadOnly Property SourceReference As String

        End Class

        ''' <summary>
        ''' A line of an input assignment has changed at its Hardware Service (on the service's
        ''' callback thread).
        ''' </summary>
        Public Event LineEvent(sender As HardwareManager, lineAssignment As LineAssignment, ev As HardwareEvent)

        ''' <summary>
        ''' An other device has triggered an assignment (on the device's thread).
        ''' </summary>
        Public Event OtherDeviceLineEvent(sender As HardwareManagerBase, e As OtherDeviceLineEventArgs)

        Private Shared ReadOnly _Metrics As New Metrics

        Private WithEvents _MediaEngine As MediaEngine
        ''' <summary>
        ''' The engine whose players and first recorder the Player and Recorder status lines follow.
        ''' </summary>
        Public Property MediaEngine As MediaEngine
            Get
                Return _MediaEngine
            End Get
            Set(value As MediaEngine)
                _MediaEngine = value
                ShowMediaEngine()
            End Set
        End Property

        Public ReadOnly Property OtherDevices As New List(Of OtherDeviceBase)

        Protected Overrides Sub OnLineEvent(lineAssignment As LineAssignment, ev As HardwareEvent)
            RaiseEvent LineEvent(Me, lineAssignment, ev)
        End Sub

#Region "Other devices"

        Public Sub AddOtherDevice(device As OtherDeviceBase)
            AddHandler device.ItemEvent, AddressOf OtherDevice_ItemEvent
            AddHandler device.PropertyChanged, AddressOf OtherDevice_PropertyChanged
            OtherDevices.Add(device)
        End Sub

        Public Sub RemoveOtherDevice(device As OtherDeviceBase)
            RemoveHandler device.ItemEvent, AddressOf OtherDevice_ItemEvent
            RemoveHandler device.PropertyChanged, AddressOf OtherDevice_PropertyChanged
            OtherDevices.Remove(device)
        End Sub

        Private Sub OtherDevice_ItemEvent(sender As OtherDeviceBase, e As OtherDeviceLineEventArgs)
            RaiseEvent OtherDeviceLineEvent(Me, e)
        End Sub

        ''' <summary>
        ''' A device that has started (IsRunning) shows the media engine's state.
        ''' </summary>
        Private Sub OtherDevice_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ShowMediaEngine()
        End Sub

        ''' <summary>
        ''' Stops the manager and lets go of the other devices.
        ''' </summary>
        Public Sub RemoveAllConnections()
            StopHardwareManager()
            For Each device In OtherDevices.ToList()
                RemoveOtherDevice(device)
            Next
        End Sub

#End Region

#Region "Status lines"

        ''' <summary>
        ''' Sets the status lines, the services' and the other devices', for which stateOf gives a
        ''' state (Nothing: the line is not its), where they show another.
        ''' </summary>
        Public Sub SetStatusLines(stateOf As Func(Of LineAssignmentBase, HardwareLineStateEnum?), reason As String)
            For Each line In LineAssignments.ToList()
                Dim state As HardwareLineStateEnum? = If(line.Assignment Is Nothing, Nothing, stateOf(line.Assignment))
                If state.HasValue AndAlso line.State <> state.Value Then
                    SetHardwareLine(line.Address, state.Value, TimeSpan.FromSeconds(1), reason)
                    line.State = state.Value
                End If
            Next
            For Each device In OtherDevices.ToList()
                For Each line In device.StatusDisplayLines.ToList()
                    Dim state As HardwareLineStateEnum? = stateOf(line.Assignment)
                    If state.HasValue AndAlso line.DeviceLine.GetState(line.DisplayReference) <> state.Value Then line.SetState(state.Value, TimeSpan.FromSeconds(1), reason)
                Next
            Next
        End Sub

        Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued, MediaPlayerState.PlayerEventArgs.ActionEnum.Started,
                     MediaPlayerState.PlayerEventArgs.ActionEnum.Paused, MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                    ShowMediaEngine()
            End Select
        End Sub

        Private Sub _MediaEngine_RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs) Handles _MediaEngine.RecorderActionEvent
            ShowMediaEngine()
        End Sub

        ''' <summary>
        ''' Sets the Player and Recorder status lines as the engine's players and first recorder are
        ''' (see PlayerStatus and RecorderStatus).
        ''' </summary>
        Private Sub ShowMediaEngine()
            Dim engine As MediaEngine = _MediaEngine
            If engine Is Nothing Then Return
            SetStatusLines(Function(assignment) As HardwareLineStateEnum?
                               Dim lit As Boolean
                               Dim player = TryCast(assignment, PlayerStatus), recorder = TryCast(assignment, RecorderStatus)
                               If player IsNot Nothing Then
                                   Dim mediaPlayer As MediaPlayerBase = Nothing
                                   engine.MediaPlayers.Players.TryGetValue(player.PlayerIndex, mediaPlayer)
                                   Dim status As MediaPlayerState.StatusEnum = If(mediaPlayer?.State.Status, MediaPlayerState.StatusEnum.Idle)
                                   lit = (player.Display = PlayerStatus.DisplayEnum.Play AndAlso status = MediaPlayerState.StatusEnum.Playing) OrElse
                                         (player.Display = PlayerStatus.DisplayEnum.Cue AndAlso status = MediaPlayerState.StatusEnum.Cued)
                               ElseIf recorder IsNot Nothing Then
                                   Dim device As MediaDeviceBase = Nothing
                                   If engine.MediaRecorders.Devices.TryGetValue(1, device) Then
                                       lit = If(recorder.Display = RecorderStatus.DisplayEnum.Rec, device.Status = MediaDeviceBase.StatusBaseEnum.Recording, device.Status = MediaDeviceBase.StatusBaseEnum.Idle)
                                   End If
                               Else
                                   Return Nothing
                               End If
                               Return If(lit, HardwareLineStateEnum.HasAction, HardwareLineStateEnum.Off)
                           End Function, "MediaEngine")
        End Sub

#End Region

#Region "Assignments"

        ''' <summary>
        ''' A new assignment of the type, with its defaults.
        ''' </summary>
        Public Shared Function GetHardwareActionClass(assignmentType As LineAssignmentTypeEnum) As LineAssignmentBase
            Select Case assignmentType
                Case LineAssignmentTypeEnum.Player : Return New PlayerControl
                Case LineAssignmentTypeEnum.Recorder : Return New RecorderControl
                Case LineAssignmentTypeEnum.MediaItem : Return New MediaItemControl
                Case LineAssignmentTypeEnum.LayoutButton : Return New LayoutControl
                Case LineAssignmentTypeEnum.Command : Return New CommandProcessorControl
                Case LineAssignmentTypeEnum.Log : Return New LogControl
                Case LineAssignmentTypeEnum.Segueing : Return New SegEditorControl
                Case LineAssignmentTypeEnum.QAE : Return New QaeControl
                Case LineAssignmentTypeEnum.OAC : Return New OACControl
                Case LineAssignmentTypeEnum.Dashboard : Return New DashboardControl
                Case LineAssignmentTypeEnum.Favourite : Return New FavouriteControl
                Case LineAssignmentTypeEnum.Other : Return New OtherControl
                Case LineAssignmentTypeEnum.PlayerStatus : Return New PlayerStatus
                Case LineAssignmentTypeEnum.RecorderStatus : Return New RecorderStatus
                Case LineAssignmentTypeEnum.SegEditorStatus : Return New SegEditorStatus
                Case LineAssignmentTypeEnum.FavouriteStatus : Return New FavouriteStatus
                Case LineAssignmentTypeEnum.QAEStatus : Return New QaeStatus
                Case LineAssignmentTypeEnum.Onair : Return New OACStatus
                Case LineAssignmentTypeEnum.OCP : Return New OCPStatus
                Case LineAssignmentTypeEnum.Network : Return New MyriadNetworkStatus
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' A copy of the line assignment, its assignment copied through its settings.
        ''' </summary>
        Public Shared Function GetCopyOfLineAssignment(line As LineAssignment) As LineAssignment
            Dim copy As New LineAssignment(GetHardwareActionClass(line.Assignment.AssignmentType)) With {
                .Address = New LineAddress(line.Address.ConnectionReference, line.Address.LineIndex),
                .Description = line.Description,
                .State = line.State}
            copy.Assignment.Xml = line.Assignment.Xml
            Return copy
        End Function

#End Region

#Region "Metrics"

        ''' <summary>
        ''' Records the hardware's set-up in the metrics.
        ''' </summary>
        Public Sub SendMetricsStatistics(properties As Dictionary(Of String, String))
            Dim values As New Dictionary(Of String, Double) From {
                {"deviceConnections", DeviceConnections.Count},
                {"lineAssignments", LineAssignments.Count},
                {"otherDevices", OtherDevices.Count}}
            _Metrics.TrackEvent("HardwareManager.Statistics", properties, values)
        End Sub

#End Region

    End Class

End Namespace

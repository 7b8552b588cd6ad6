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

        Public Property MediaEngine As MediaEngine
        Public ReadOnly Property OtherDevices As New List(Of OtherDeviceBase)

        Protected Overrides Sub OnLineEvent(lineAssignment As LineAssignment, ev As HardwareEvent)
            RaiseEvent LineEvent(Me, lineAssignment, ev)
        End Sub

#Region "Other devices"

        Public Sub AddOtherDevice(device As OtherDeviceBase)
            AddHandler device.ItemEvent, AddressOf OtherDevice_ItemEvent
            OtherDevices.Add(device)
        End Sub

        Public Sub RemoveOtherDevice(device As OtherDeviceBase)
            RemoveHandler device.ItemEvent, AddressOf OtherDevice_ItemEvent
            OtherDevices.Remove(device)
        End Sub

        Private Sub OtherDevice_ItemEvent(sender As OtherDeviceBase, e As OtherDeviceLineEventArgs)
            RaiseEvent OtherDeviceLineEvent(Me, e)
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

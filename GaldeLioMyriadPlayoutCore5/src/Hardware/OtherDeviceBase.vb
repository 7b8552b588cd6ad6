Imports System.ComponentModel

Namespace Hardware

    ''' <summary>
    ''' A device of the playout's own rather than of the Hardware Service, such as an X-keys keypad:
    ''' its keys trigger assignments (TriggerItemEvent), which the manager raises as
    ''' OtherDeviceLineEvent once the device is added to it, and its lamps show status assignments
    ''' (StatusDisplayLines), set through SetStatusDisplayLine.
    ''' </summary>
    Public MustInherit Class OtherDeviceBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' A status assignment shown on a line of the device, in one of its layers
        ''' (DisplayReference).
        ''' </summary>
        Public Class StatusDisplayLine

            Private ReadOnly _Device As OtherDeviceBase

            Public Sub New(device As OtherDeviceBase, assignment As LineAssignmentBase, deviceLine As OtherDeviceLineBase, displayReference As Integer)
                _Device = device
                Me.Assignment = assignment
                Me.DeviceLine = deviceLine
                Me.DisplayReference = displayReference
            End Sub

            Public ReadOnly Property Assignment As LineAssignmentBase
            Public ReadOnly Property DeviceLine As OtherDeviceLineBase
            Public ReadOnly Property DisplayReference As Integer

            Public Sub SetState(newState As HardwareLineStateEnum, pulseDuration As TimeSpan, reason As String)
                _Device.SetStatusDisplayLine(Me, newState, pulseDuration, reason)
            End Sub

            Public Overrides Function ToString() As String
                Return $"{Assignment} on {DeviceLine} ({DisplayReference})"
            End Function

        End Class

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' An assignment has been triggered; the manager raises it as OtherDeviceLineEvent.
        ''' </summary>
        Friend Event ItemEvent(sender As OtherDeviceBase, e As HardwareManager.OtherDeviceLineEventArgs)

        Public ReadOnly Property StatusDisplayLines As New List(Of StatusDisplayLine)

        Protected Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Sub AddStatusDisplayLine(line As StatusDisplayLine)
            StatusDisplayLines.Add(line)
        End Sub

        ''' <summary>
        ''' Shows the state on the line's device line.
        ''' </summary>
        Protected MustOverride Sub SetStatusDisplayLine(line As StatusDisplayLine, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, reason As String)

        ''' <summary>
        ''' The device's line has gone on or off: source names the line.
        ''' </summary>
        Protected Sub TriggerItemEvent(assignment As LineAssignmentBase, isOn As Boolean, source As String)
            RaiseEvent ItemEvent(Me, New HardwareManager.OtherDeviceLineEventArgs(assignment, isOn, source))
        End Sub

    End Class

    ''' <summary>
    ''' A line (a key or lamp) of an other device, which can show a state in each of its layers
    ''' (display references).
    ''' </summary>
    Public MustInherit Class OtherDeviceLineBase

        Public MustOverride Function GetState(displayReference As Integer) As HardwareLineStateEnum

    End Class

End Namespace

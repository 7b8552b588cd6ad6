Imports System.Runtime.Serialization

''' <summary>
''' A change of one line, as the service sends it to its clients.
''' </summary>
<DataContract>
Public Class HardwareEvent

    Public Sub New(device As DeviceBase, line As Line, server As ServerInfo)
        ServiceDeviceIndex = device.DeviceReference
        DeviceLineIndex = line.LineIndex
        LineType = line.LineType
        NewState = line.State
        PreviousState = line.PreviousState
        IsOn = line.IsOn
        Me.Server = server
    End Sub

    <DataMember> Public Property ServiceDeviceIndex As Integer
    <DataMember> Public Property DeviceLineIndex As Integer
    <DataMember> Public Property LineType As HardwareLineTypeEnum
    <DataMember> Public Property NewState As HardwareLineStateEnum
    <DataMember> Public Property PreviousState As HardwareLineStateEnum
    <DataMember> Public Property IsOn As Boolean
    ''' <summary>
    ''' Sent to every client; events that are not are sent to monitoring clients only.
    ''' </summary>
    <DataMember> Public Property IsEditable As Boolean = True
    <DataMember> Public Property Server As ServerInfo

End Class

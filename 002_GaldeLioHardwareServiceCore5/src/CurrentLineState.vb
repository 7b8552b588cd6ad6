Imports System.Runtime.Serialization

''' <summary>
''' The state of one line, as GetAllLineStates returns it.
''' </summary>
<DataContract>
Public Class CurrentLineState

    <DataMember> Public Property ServiceDeviceIndex As Integer
    <DataMember> Public Property LineIndex As Integer
    <DataMember> Public Property LineState As HardwareLineStateEnum

End Class

Imports System.Runtime.Serialization

''' <summary>
''' A line of a device, such as a client's heartbeat line.
''' </summary>
<DataContract>
Public Class ClientLineSubscription

    <DataMember> Public Property ServerDeviceIndex As Integer
    <DataMember> Public Property DeviceLineIndex As Integer

End Class

Imports System.Runtime.Serialization

''' <summary>
''' One entry of the service's log or of a client's log, as the admin status page shows it.
''' </summary>
<DataContract>
Public Class HardwareServerLogEntry

    Public Enum LogEntryTypeEnum
        Register
        Unregister
        SetLine
        Subscribe
        Unsubscribe
        SetConfig
        RegisterHeartbeat
        UnregisterHeartbeat
        SubscribeToMonitoring
        UnsubscribeToMonitoring
    End Enum

    <DataMember> Public Property Type As LogEntryTypeEnum
    <DataMember> Public Property Timestamp As Date
    <DataMember> Public Property DeviceName As String
    <DataMember> Public Property LineName As String
    <DataMember> Public Property LineState As HardwareLineStateEnum
    <DataMember> Public Property PulseDuration As TimeSpan
    ''' <summary>
    ''' The client of a service log entry; Nothing for a change made by the configuration tools.
    ''' </summary>
    <DataMember> Public Property Client As ClientConnectionInfo

End Class

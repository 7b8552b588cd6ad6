Imports System.Runtime.Serialization

''' <summary>
''' Which service a device and its events come from.
''' </summary>
<DataContract>
Public Class ServerInfo

    ''' <param name="index">The client's number for the service; the service itself gives -1.</param>
    Public Sub New(index As Integer, hostName As String, machineName As String, port As Integer)
        Me.Index = index
        Me.HostName = hostName
        Me.MachineName = machineName
        Me.Port = port
    End Sub

    <DataMember> Public Property Index As Integer
    <DataMember> Public Property HostName As String
    <DataMember> Public Property MachineName As String
    <DataMember> Public Property Port As Integer

End Class

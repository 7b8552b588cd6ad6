Imports System.Net

''' <summary>
''' A client's request, for the HardwareServer events. ClientHandle is -1 where no client is known.
''' </summary>
Public Class HardwareRequestEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Carries a client request's endpoint, handle and message to the HardwareServer events; the
    ''' second constructor adds a device and line number with an empty message, and both numbers
    ''' stay -1 under the first constructor.
    ''' </summary>
    Public Sub New(endPoint As IPEndPoint, clientHandle As Long, message As String)
        Me.EndPoint = endPoint
        Me.ClientHandle = clientHandle
        Me.Message = message
    End Sub

    Public Sub New(endPoint As IPEndPoint, serviceDeviceNumber As Integer, lineNumber As Integer, clientHandle As UInteger)
        ' The UInteger handle widens to Long with no loss.
        Me.New(endPoint, clientHandle, "")
        Me.ServiceDeviceNumber = serviceDeviceNumber
        Me.LineNumber = lineNumber
    End Sub

    Public ReadOnly Property EndPoint As IPEndPoint
    Public ReadOnly Property ClientHandle As Long
    Public ReadOnly Property Message As String
    Public ReadOnly Property ServiceDeviceNumber As Integer = -1
    Public ReadOnly Property LineNumber As Integer = -1

End Class

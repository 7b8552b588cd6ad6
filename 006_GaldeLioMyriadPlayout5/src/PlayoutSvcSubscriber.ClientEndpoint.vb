Imports System.ServiceModel
Imports System.ServiceModel.Channels

Partial Public Class PlayoutSvcSubscriber

    ''' <summary>
    ''' The callback channel as the callback contract, to match a caller's (Is).
    ''' </summary>
    Public ReadOnly Property CallbackClient As MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback
        Get
            Return Callback
        End Get
    End Property

    ''' <summary>
    ''' The client's address and port, as its subscribing call came in. Where the transport tells
    ''' none (Mono's net.tcp) they are the session's id and 0, which still tell connections apart.
    ''' </summary>
    Public ReadOnly Property CallbackIPAddress As String = ""
    Public ReadOnly Property CallbackPort As Integer

    Public ReadOnly Property ClientIpAddress As String
        Get
            Return $"{CallbackIPAddress}:{CallbackPort}"
        End Get
    End Property

    Private Sub ReadClientEndpoint(context As OperationContext)
        Dim value As Object = Nothing
        If context Is Nothing Then Return
        If Not context.IncomingMessageProperties.TryGetValue(RemoteEndpointMessageProperty.Name, value) Then
            _CallbackIPAddress = If(context.SessionId, "")
            Return
        End If
        Dim endpoint As RemoteEndpointMessageProperty = DirectCast(value, RemoteEndpointMessageProperty)
        _CallbackIPAddress = endpoint.Address
        _CallbackPort = endpoint.Port
    End Sub

End Class

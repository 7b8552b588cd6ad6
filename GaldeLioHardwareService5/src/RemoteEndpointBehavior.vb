Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

''' <summary>
''' Gives each incoming message the caller's address (RemoteEndpointMessageProperty), which the
''' service's operations read. .NET's net.tcp transport adds it itself; Mono's does not, so it is
''' taken from the session channel's remote address. A message that has it is left as it is.
''' </summary>
Public Class RemoteEndpointBehavior
    Implements IServiceBehavior, IDispatchMessageInspector

    Public Sub ApplyDispatchBehavior(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        For Each channelDispatcher In serviceHostBase.ChannelDispatchers.OfType(Of ChannelDispatcher)()
            For Each endpoint In channelDispatcher.Endpoints
                endpoint.DispatchRuntime.MessageInspectors.Add(Me)
            Next
        Next
    End Sub

    Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
        If Not request.Properties.ContainsKey(RemoteEndpointMessageProperty.Name) AndAlso channel.RemoteAddress IsNot Nothing Then
            Dim caller As Uri = channel.RemoteAddress.Uri
            request.Properties.Add(RemoteEndpointMessageProperty.Name, New RemoteEndpointMessageProperty(caller.Host, caller.Port))
        End If
        Return Nothing
    End Function

    Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
    End Sub

    Public Sub Validate(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
    End Sub

    Public Sub AddBindingParameters(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As ObjectModel.Collection(Of ServiceEndpoint), bindingParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
    End Sub

End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ServiceSubscriberBaseTests

    ''' <summary>
    ''' A WCF callback contract needs a session, so each client's channel keeps its own session that
    ''' the service can call back on.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IProbeCallback), SessionMode:=SessionMode.Required)>
    Public Interface IProbe
        <OperationContract> Sub Subscribe()
    End Interface

    Public Interface IProbeCallback
        <OperationContract(IsOneWay:=True)> Sub Hello()
    End Interface

    Public Class ProbeSubscriber
        Inherits ServiceSubscriberBase
        ''' <summary>
        ''' The context must be the one of the Subscribe call that is in progress, which is why the
        ''' service passes OperationContext.Current.
        ''' </summary>
        Public Sub New(context As OperationContext)
            FillFromOperationContext(Of IProbeCallback)(context)
        End Sub
    End Class

    ''' <summary>
    ''' With a single instance, the Subscribers list the test reads belongs to the same object the
    ''' host serves. Reentrant allows callbacks to leave a running call.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant)>
    Public Class ProbeService
        Implements IProbe
        Public ReadOnly Subscribers As New List(Of ProbeSubscriber)
        Public Sub Subscribe() Implements IProbe.Subscribe
            Subscribers.Add(New ProbeSubscriber(OperationContext.Current))
        End Sub
    End Class

    ''' <summary>
    ''' The client's callback object. Its event lets the test wait for the one-way Hello to arrive.
    ''' </summary>
    Public Class ProbeCallback
        Implements IProbeCallback
        Public ReadOnly HelloReceived As New ManualResetEventSlim
        Public Sub Hello() Implements IProbeCallback.Hello
            HelloReceived.Set()
        End Sub
    End Class

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port, which is read and then released for
        ' the service host to bind.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    <Fact>
    Public Sub TheSubscriberReachesItsClientAndSaysWhenItsChannelIsDropped()
        Dim address = $"net.tcp://127.0.0.1:{FreePort()}/probe"
        Dim service As New ProbeService
        Dim host As New ServiceHost(service)
        host.AddServiceEndpoint(GetType(IProbe), New NetTcpBinding(SecurityMode.None), address)
        host.Open()
        Try
            Dim callback As New ProbeCallback
            Dim factory As New DuplexChannelFactory(Of IProbe)(New InstanceContext(callback), New NetTcpBinding(SecurityMode.None), address)
            Dim client = factory.CreateChannel()
            ' Subscribe is a two-way call, so when it returns the service has already added the
            ' subscriber that Single reads.
            client.Subscribe()

            Dim subscriber = service.Subscribers.Single()
            Dim closed As New ManualResetEventSlim
            Dim closedSender As Object = Nothing
            AddHandler subscriber.CallbackClosedEvent, Sub(sender, e)
                                                           closedSender = sender
                                                           closed.Set()
                                                       End Sub
            ' Calling through the stored callback proves that it reaches this client.
            DirectCast(subscriber.SubscriberCallback, IProbeCallback).Hello()
            Assert.True(callback.HelloReceived.Wait(TimeSpan.FromSeconds(10)))

            ' The hosts drop a subscriber whose callback failed by aborting its channel.
            subscriber.CallbackIComm.Abort()
            ' Aborting the channel must raise CallbackClosedEvent, and the sender must be that
            ' same channel object.
            Assert.True(closed.Wait(TimeSpan.FromSeconds(10)))
            Assert.Same(subscriber.CallbackIComm, closedSender)
            factory.Abort()
        Finally
            ' Aborting instead of closing drops the host without waiting on open sessions.
            host.Abort()
        End Try
    End Sub

End Class

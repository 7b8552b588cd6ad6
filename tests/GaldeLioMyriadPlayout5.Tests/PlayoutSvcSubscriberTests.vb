Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService

''' <summary>
''' A subscriber of 006's playout service takes its client's callback channel and address from the
''' call that subscribed it (a net.tcp duplex call on loopback), or else the call's session.
''' </summary>
Public Class PlayoutSvcSubscriberTests

    ''' <summary>
    ''' A duplex contract whose callback side is IPlayoutSvcCallback, so a client must connect
    ''' through a DuplexChannelFactory and the service can take that callback channel from the
    ''' call's OperationContext.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IPlayoutSvcCallback))>
    Public Interface ISubscribeProbe
        <OperationContract> Function Subscribe() As String
    End Interface

    ''' <summary>
    ''' The host is built around one ready-made Probe object (New ServiceHost(New Probe())), and WCF
    ''' accepts a service instance only when InstanceContextMode is Single.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class Probe
        Implements ISubscribeProbe
        ''' <summary>
        ''' Builds a PlayoutSvcSubscriber from the current call and reports four '|'-separated
        ''' fields: whether its CallbackClient is the very object of the call's callback channel,
        ''' where its address came from, whether ClientIpAddress is address and port joined by ':',
        ''' and ClientIpAddress itself.
        ''' </summary>
        Public Function Subscribe() As String Implements ISubscribeProbe.Subscribe
            Dim s As New PlayoutSvcSubscriber("probe", "ref", OperationContext.Current)
            Dim context As OperationContext = OperationContext.Current
            ' With a positive CallbackPort the address is reported as it is; otherwise an address
            ' equal to the SessionId is reported as "session", so the test can compare a fixed
            ' word instead of a per-call id.
            Dim where As String = If(s.CallbackPort > 0, s.CallbackIPAddress, If(s.CallbackIPAddress = context.SessionId, "session", s.CallbackIPAddress))
            Return $"{s.CallbackClient Is context.GetCallbackChannel(Of IPlayoutSvcCallback)()}|{where}|{s.ClientIpAddress = s.CallbackIPAddress & ":" & s.CallbackPort}|{s.ClientIpAddress}"
        End Function
    End Class

    ''' <summary>
    ''' A client's callback; it keeps the QAE events it is sent, and is told when the service ends.
    ''' </summary>
    <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class Client
        Implements IPlayoutSvcCallback
        ''' <summary>
        ''' With ConcurrencyMode.Multiple and no synchronization context, callbacks can arrive at
        ''' once on any thread, so both fields are thread-safe types; the QAE events collect here
        ''' and are never taken by this class.
        ''' </summary>
        Public ReadOnly QaeEvents As New Concurrent.BlockingCollection(Of IPlayoutSvcCallback.QaeCallbackParams)
        ''' <summary>
        ''' Set by ServerTerminating and never reset here.
        ''' </summary>
        Public ReadOnly Terminating As New Threading.ManualResetEventSlim
        Public Sub ServerTerminating() Implements IPlayoutSvcCallback.ServerTerminating
            Terminating.Set()
        End Sub
        Public Sub QaeEventCallback(params As IPlayoutSvcCallback.QaeCallbackParams) Implements IPlayoutSvcCallback.QaeEventCallback
            QaeEvents.Add(params)
        End Sub
        ''' <summary>
        ''' The remaining callbacks do nothing; only QAE events and termination are kept.
        ''' </summary>
        Public Sub StationClosedCallback(stationId As Integer) Implements IPlayoutSvcCallback.StationClosedCallback
        End Sub
        Public Sub StationOpenedCallback(stationInfo As StationInfo) Implements IPlayoutSvcCallback.StationOpenedCallback
        End Sub
        Public Sub CurrentUserChanged(user As MyriadUser) Implements IPlayoutSvcCallback.CurrentUserChanged
        End Sub
        Public Sub LogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, newValue As String) Implements IPlayoutSvcCallback.LogItemChanged
        End Sub
        Public Sub SmartInfoCurrentItemUpdate(info As SmartInfo.SmartInfoItem) Implements IPlayoutSvcCallback.SmartInfoCurrentItemUpdate
        End Sub
        Public Sub SmartInfoWeatherUpdate(info As SmartInfo.Weather.WeatherReport) Implements IPlayoutSvcCallback.SmartInfoWeatherUpdate
        End Sub
        Public Sub QaeItemsUpdate(items As QaeItems) Implements IPlayoutSvcCallback.QaeItemsUpdate
        End Sub
        Public Sub QaeItemPositionUpdate(itemReference As Long, position As QnxtAudioEngine.QaeItemPositionUpdate) Implements IPlayoutSvcCallback.QaeItemPositionUpdate
        End Sub
    End Class

    <Fact>
    Public Sub ASubscriberKnowsItsCallbackAndItsClientsAddress()
        ' Port 0 makes the system pick a free port; the listener is stopped at once so the service
        ' host can bind that port in the address built from it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim address As String = $"net.tcp://127.0.0.1:{CType(free.LocalEndpoint, IPEndPoint).Port}/probe"
        free.Stop()
        ' The host must be open before any client channel calls Subscribe.
        Dim host As New ServiceHost(New Probe())
        host.AddServiceEndpoint(GetType(ISubscribeProbe), New NetTcpBinding(SecurityMode.None), address)
        host.Open()
        Try
            ' Each client gets its own InstanceContext around a new Client, the object that
            ' receives callbacks on this duplex channel.
            Dim factory As New DuplexChannelFactory(Of ISubscribeProbe)(New InstanceContext(New Client()), New NetTcpBinding(SecurityMode.None), address)
            Dim proxy As ISubscribeProbe = factory.CreateChannel()
            Dim first() As String = proxy.Subscribe().Split("|"c)
            ' Mono's net.tcp gives no client endpoint: the session stands for it.
            Assert.Equal(If(Type.GetType("Mono.Runtime") Is Nothing, "True|127.0.0.1|True", "True|session|True"), String.Join("|", first.Take(3)))
            ' A second client is told apart from the first, so the service does not refuse it as a re-subscription.
            Dim factory2 As New DuplexChannelFactory(Of ISubscribeProbe)(New InstanceContext(New Client()), New NetTcpBinding(SecurityMode.None), address)
            Assert.NotEqual(first(3), factory2.CreateChannel().Subscribe().Split("|"c)(3))
            factory2.Close()
            ' Client factories are closed before the host closes in Finally.
            factory.Close()
        Finally
            ' Runs even when an assertion fails, so the port and host are released.
            host.Close()
        End Try
    End Sub

End Class

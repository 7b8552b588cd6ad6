''' <summary>
''' 002-5: subscriptions, the events pushed through the callback, and monitoring.
''' </summary>
Public Class SubscriptionTests

    ''' <summary>
    ''' Fixed port of the AeqReceiveGpo device, unlike the free ports picked for other devices;
    ''' because it is fixed, the test assembly turns off parallel test runs.
    ''' </summary>
    Private Const AeqPort As Integer = 2001

    <Fact>
    Public Sub ASubscriberIsCalledBackWhenAnInputChanges()
        ' A random loopback port from 20000 to 31999 that could be bound at the time of the call;
        ' the virtual device's TCP listener is configured on it.
        Dim vndPort As Integer = TestService.FreePort()
        ' ConnectTo retries until the listener accepts and then waits for the answer to a query,
        ' so the peer is attached before any line text is sent.
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort), TestService.Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 2)}).Start(),
              peer = TextPeer.ConnectTo(vndPort)
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Subscribe(client.Handle, 1, 3))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Subscribe(client.Handle, 2, 7))

            ' A carriage return ends the line text; the resulting change reaches the client
            ' through its HardwareEvents callback, which queues it in Events.
            peer.Send("HWLINE {3} ON" & vbCr)
            ' NextEvent discards events for other lines and gives Nothing after TestService.Wait
            ' (5 s), so the NotNull assertion is the timeout check.
            Dim vndEvent = client.NextEvent(1, 3, isOn:=True)
            Assert.NotNull(vndEvent)
            Assert.Equal(HardwareLineStateEnum.Set, vndEvent.NewState)
            ' The event names the server it came from, and the test expects the service's own TCP
            ' port there.
            Assert.Equal(service.Port, vndEvent.Server.Port)

            TextPeer.SendUdp(AeqPort, Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({7, 1}).ToArray())
            Dim aeqEvent = client.NextEvent(2, 7, isOn:=True)
            Assert.NotNull(aeqEvent)
            Assert.Equal(HardwareLineTypeEnum.Input, aeqEvent.LineType)

            Dim isOn As Boolean
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.SubscribeWithStateReturn(client.Handle, 1, 4, isOn))
            Assert.False(isOn)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.SubscribeWithStateReturn(client.Handle, 2, 6, isOn))
            peer.Send("HWLINE {5} ON" & vbCr)
            Assert.NotNull(client.NextEvent(1, 5, isOn:=True))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.SubscribeWithStateReturn(client.Handle, 1, 5, isOn))
            Assert.True(isOn)
        End Using
    End Sub

    <Fact>
    Public Sub SubscriptionsAreCheckedAndRemoved()
        ' Device 2 is in the configuration but marked disabled.
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.SetAvailabilityOf(TestService.Vnd(2), False)}).Start()
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Subscribe(client.Handle, 1, 3))
            ' Subscribing twice to the same line is refused, not counted twice.
            Assert.Equal(HardwareReturnCodeEnum.AlreadySubscribed, client.Channel.Subscribe(client.Handle, 1, 3))
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, client.Channel.Subscribe(client.Handle, 2, 3))
            ' Reference 9 is not configured at all and gets the same code as the disabled device.
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, client.Channel.Subscribe(client.Handle, 9, 3))
            ' A handle the service did not give out is not registered.
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Channel.Subscribe(client.Handle + 1UI, 1, 4))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Unsubscribe(client.Handle, 1, 3))
            ' Once removed, the subscription cannot be removed again, but it can be made again.
            Assert.Equal(HardwareReturnCodeEnum.NotSubscribed, client.Channel.Unsubscribe(client.Handle, 1, 3))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Subscribe(client.Handle, 1, 3))
        End Using
    End Sub

    <Fact>
    Public Sub ALocalClientSubscribesToMonitoring()
        Using service = New TestService().WithConfig({TestService.Vnd(1)}).Start()
            Dim client = service.Connect()
            ' The same state object is checked after each call below, so the test relies on it
            ' showing later changes.
            Dim state = service.Server.AdminQueryStateObject("ADMIN_PASSWORD_PLACEHOLDER")

            ' The monitoring calls take the handle as an Integer, hence the conversion from
            ' UInteger.
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.SubscribeToMonitoring(CInt(client.Handle)))
            Assert.True(state.Clients.Single().SubscribesToMonitoring)
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Channel.SubscribeToMonitoring(CInt(client.Handle) + 1))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.UnsubscribeFromMonitoring(CInt(client.Handle)))
            Assert.False(state.Clients.Single().SubscribesToMonitoring)
        End Using
    End Sub

End Class

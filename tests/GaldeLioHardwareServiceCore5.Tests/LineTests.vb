''' <summary>
''' 002-4 setting output lines, 002-6 the heartbeat line and 002-7 reading line states, seen on a
''' Virtual Network Device's TCP peer and a KMTronic LAN board's UDP peer.
''' </summary>
Public Class LineTests

    ''' <summary>
    ''' Passed to AdminQueryStateObject to reach the server's client and device lists.
    ''' </summary>
    Private Const AdminPassword As String = "ADMIN_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' Every test here starts from VND 1 listening on a free TCP port and VND 2 marked unavailable,
    ''' plus any extra devices. It returns only when VND 1 counts the peer as its one connected
    ''' client, so no line change goes out before the peer can see it. Devices.First() is VND 1
    ''' because VND 1 is configured first.
    ''' </summary>
    Private Shared Function StartWithPeer(service As TestService, ParamArray more As XElement()) As TextPeer
        Dim vndPort As Integer = TestService.FreePort()
        service.WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort), TestService.SetAvailabilityOf(TestService.Vnd(2), False)}.Concat(more)).Start()
        Dim peer = TextPeer.ConnectTo(vndPort)
        Dim vnd = DirectCast(service.Server.AdminQueryStateObject(AdminPassword).Devices.First(), VirtualNetworkDevice)
        Assert.True(TestService.WaitUntil(Function() vnd.ConnectedClients.Count = 1))
        Return peer
    End Function

    <Fact>
    Public Sub SetClearAndPulseAreSeenOnTheDevice()
        Using service As New TestService, peer = StartWithPeer(service)
            Dim client = service.Connect()

            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(1, 7, HardwareLineStateEnum.Set))
            ' The device writes the line number in braces, then ON, then two carriage returns.
            Assert.True(peer.WaitFor("HWLINE {7} ON" & vbCr & vbCr))
            Assert.Equal(HardwareLineStateEnum.Set, client.LineState(1, 7))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(1, 7, HardwareLineStateEnum.Clear))
            Assert.True(peer.WaitFor("HWLINE {7} OFF"))

            ' The stopwatch starts before the call, so the time until OFF is seen must cover the
            ' whole 400 ms pulse; the upper bound of 3000 leaves room for a slow run.
            Dim pulse As Stopwatch = Stopwatch.StartNew()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(1, 8, HardwareLineStateEnum.Pulse, 400))
            Assert.True(peer.WaitFor("HWLINE {8} ON"))
            Assert.True(peer.WaitFor("HWLINE {8} OFF"))
            Assert.InRange(pulse.ElapsedMilliseconds, 400, 3000)
            Assert.Equal(HardwareLineStateEnum.Clear, client.LineState(1, 8))
        End Using
    End Sub

    <Fact>
    Public Sub SettingALineThatIsNotThereIsRefused()
        Using service As New TestService, peer = StartWithPeer(service)
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, client.SetLine(9, 1, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareReturnCodeEnum.DeviceNotAvailable, client.SetLine(2, 1, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareReturnCodeEnum.LineNotAvailable, client.SetLine(1, 101, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareReturnCodeEnum.NotRegistered, client.Channel.SetHardwareLine(client.Handle + 1UI, 1, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
        End Using
    End Sub

    <Fact>
    Public Sub LineStatesAreRead()
        Using service As New TestService, peer = StartWithPeer(service)
            Dim client = service.Connect()
            client.SetLine(1, 3, HardwareLineStateEnum.Set)
            client.SetLine(1, 4, HardwareLineStateEnum.Set)
            client.SetLine(1, 4, HardwareLineStateEnum.Clear)

            Assert.Equal(HardwareLineStateEnum.Set, client.LineState(1, 3))
            ' GetLineIsOn reports the same state as a Boolean.
            Assert.True(service.Server.GetLineIsOn(client.Handle, 1, 3))
            Assert.Equal({"1/3/Set", "1/4/Clear"}, client.Channel.GetAllLineStates("").Select(Function(s) $"{s.ServiceDeviceIndex}/{s.LineIndex}/{s.LineState}"))
            ' An unknown client, device or line reads as Clear.
            Assert.Equal(HardwareLineStateEnum.Clear, client.Channel.GetLineState(client.Handle + 1UI, 1, 3))
            ' An unconfigured device reads as Clear rather than returning an error.
            Assert.Equal(HardwareLineStateEnum.Clear, client.LineState(9, 3))
        End Using
    End Sub

    ''' <summary>
    ''' The heartbeat line flashes on the relay board while its client is registered.
    ''' </summary>
    <Fact>
    Public Sub TheHeartbeatLineFlashesUntilItIsUnregistered()
        Dim boardPort As Integer = TestService.FreePort(SocketType.Dgram)
        ' The board is a TextPeer listening on the destination port, so the service's datagrams
        ' can be waited for as text.
        Dim kmtronic = TestService.Device(HardwareDeviceTypeEnum.KMTronic, 500, parameters:=New XElement("additionalParameters",
            New XElement("deviceType", 1), New XElement("portName", ""), New XElement("lanIpAddress", "127.0.0.1"),
            New XElement("lanUdpSourcePort", TestService.FreePort(SocketType.Dgram)), New XElement("lanUdpDestinationPort", boardPort)))
        Using service As New TestService, board = TextPeer.ListenUdp(boardPort), peer = StartWithPeer(service, kmtronic)
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.NotAnOutputLine, client.Channel.RegisterHeartbeatLine(client.Handle, 1, 5))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.RegisterHeartbeatLine(client.Handle, 500, 2))
            ' Registering turns the line to Flash at once.
            Assert.Equal(HardwareLineStateEnum.Flash, client.LineState(500, 2))
            ' Relay 2 alone gives mask 2; seeing on, off and on again shows the line keeps
            ' alternating rather than being set once.
            Assert.True(board.WaitFor("FFE002"))
            Assert.True(board.WaitFor("FFE000"))
            Assert.True(board.WaitFor("FFE002"))

            Assert.Equal(HardwareReturnCodeEnum.HeartbeatLineNotRegistered, client.Channel.UnregisterHeartbeatLine(client.Handle, 500, 3))
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.UnregisterHeartbeatLine(client.Handle, 500, 2))
            Assert.Equal(HardwareLineStateEnum.Clear, client.LineState(500, 2))
            ' Unregistering clears the line and sends the all-off mask.
            Assert.True(board.WaitFor("FFE000"))
        End Using
    End Sub

    <Fact>
    Public Sub TheHeartbeatLineIsClearedWhenItsClientUnregisters()
        ' The BR switcher at 700 provides the output line that the heartbeat uses.
        Using service As New TestService, peer = StartWithPeer(service, TestService.Device(HardwareDeviceTypeEnum.BrSwitcher, 700))
            Dim client = service.Connect()
            Dim other = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.RegisterHeartbeatLine(client.Handle, 700, 1))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.UnRegister(client.Handle))
            ' A second client reads the line, because the first client's handle is gone after
            ' UnRegister.
            Assert.Equal(HardwareLineStateEnum.Clear, other.LineState(700, 1))
        End Using
    End Sub

End Class

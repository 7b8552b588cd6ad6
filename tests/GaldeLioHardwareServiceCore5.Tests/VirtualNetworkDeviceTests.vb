''' <summary>
''' 002-10: the Virtual Network Device's lines over TCP listen, UDP listen, TCP connect and UDP send.
''' </summary>
Public Class VirtualNetworkDeviceTests

    <Fact>
    Public Sub TcpListenSetsLinesAndAnswersTheQuery()
        Dim vndPort As Integer = TestService.FreePort()
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort)}).Start(), peer = TextPeer.ConnectTo(vndPort)
            Dim client = service.Connect()
            ' The first line ends with LF and the second with CRLF; both are expected to be taken
            ' as line ends.
            peer.Send("HWLINE {12} ON" & vbLf & "HWLINE {13} ON" & vbCrLf)
            Assert.True(TestService.WaitUntil(Function() client.LineState(1, 13) = HardwareLineStateEnum.Set))
            Assert.Equal(HardwareLineStateEnum.Set, client.LineState(1, 12))

            ' The query answers with the state of each line, one per CR-terminated line, in
            ' ascending order.
            peer.Send("hw?" & vbCr)
            ' WaitFor drops the received text up to the end of the match, so the next WaitFor
            ' looks only at the rest of the answer.
            Assert.True(peer.WaitFor("HWLINE {11} OFF" & vbCr & "HWLINE {12} ON" & vbCr & "HWLINE {13} ON" & vbCr))
            Assert.True(peer.WaitFor("HWLINE {100} OFF" & vbCr & vbCr))

            peer.Send("HWLINE {13} OFF" & vbCr)
            Assert.True(TestService.WaitUntil(Function() client.LineState(1, 13) = HardwareLineStateEnum.Clear))

            ' 256 clients are served; one more is closed at once.
            Dim others As New List(Of Socket)
            ' Try/Finally closes the 256 sockets even when an assertion fails.
            Try
                For i As Integer = 1 To 256
                    others.Add(New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                    others.Last().Connect(IPAddress.Loopback, vndPort)
                Next
                Assert.True(TestService.WaitUntil(Function()
                                                      ' A ReceiveTimeout of 200 ms makes a connection that
                                                      ' stays open throw, which counts as not yet closed;
                                                      ' the check is retried until TestService.Wait has
                                                      ' passed.
                                                      Using extra As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 200}
                                                          extra.Connect(IPAddress.Loopback, vndPort)
                                                          Try
                                                              ' A zero-byte receive means the device closed the
                                                              ' surplus connection in an orderly way.
                                                              Return extra.Receive(New Byte(0) {}) = 0
                                                          Catch ex As SocketException
                                                              Return False
                                                          End Try
                                                      End Using
                                                  End Function))
            Finally
                others.ForEach(Sub(o) o.Close())
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UdpListenSetsLinesAndAnswersTheQuery()
        ' FreePort with Dgram binds a UDP socket to test the port, since the device listens with
        ' UDP here.
        Dim vndPort As Integer = TestService.FreePort(SocketType.Dgram)
        Using service = New TestService().WithConfig({TestService.Vnd(1, udpListenPort:=vndPort)}).Start()
            Dim client = service.Connect()
            ' The device may not be listening when the first datagram is sent, and UDP drops it
            ' silently, so the datagram is sent again on each poll.
            Assert.True(TestService.WaitUntil(Function()
                                                  TextPeer.SendUdp(vndPort, Encoding.ASCII.GetBytes("HWLINE {21} ON"))
                                                  Return client.LineState(1, 21) = HardwareLineStateEnum.Set
                                              End Function))
            ' The query is answered to the sender, from the listening port.
            Using peer = TextPeer.ConnectUdp(vndPort)
                peer.Send("hw?" & vbCr)
                Assert.True(peer.WaitFor("HWLINE {20} OFF" & vbCr & "HWLINE {21} ON" & vbCr))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TcpConnectSendsAndReceivesLines()
        ' Port 0 lets the system choose a free port, read back from LocalEndpoint. The listener
        ' starts before the service, so the device's connection attempt finds it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim peerPort As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
            ' Accept waits up to 5 s for the device's first connection.
            Using service = New TestService().WithConfig({TestService.Vnd(1, tcpConnectPort:=peerPort)}).Start(), peer = TextPeer.Accept(listener)
                Dim client = service.Connect()
                ' Setting a line on the device is expected to send its text to the peer the device
                ' connected to.
                Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(1, 31, HardwareLineStateEnum.Set))
                Assert.True(peer.WaitFor("HWLINE {31} ON" & vbCr))

                peer.Send("HWLINE {32} ON" & vbCr)
                Assert.True(TestService.WaitUntil(Function() client.LineState(1, 32) = HardwareLineStateEnum.Set))
            End Using
        Finally
            ' The listener is stopped even when the service or an assertion throws.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub UdpSendSendsLines()
        Dim peerPort As Integer = TestService.FreePort(SocketType.Dgram)
        ' The UDP peer is bound before the service starts, so the device's first datagram has a
        ' receiver. Being declared first, it is also disposed of last.
        Using peer = TextPeer.ListenUdp(peerPort), service = New TestService().WithConfig({TestService.Vnd(1, udpSendPort:=peerPort)}).Start()
            Dim client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(1, 41, HardwareLineStateEnum.Set))
            Assert.True(peer.WaitFor("HWLINE {41} ON" & vbCr))
        End Using
    End Sub

End Class

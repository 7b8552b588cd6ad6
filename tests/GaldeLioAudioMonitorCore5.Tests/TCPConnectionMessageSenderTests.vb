Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.AudioMonitorCore5

Public Class TCPConnectionMessageSenderTests

    <Fact>
    Public Sub SendMessageIsReceivedByThePeer()
        ' Port 0 lets the system pick a free loopback port, which is then read back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        Dim peerText = Task.Run(Function()
                                    ' ReadToEnd returns only when the sender closes the
                                    ' connection, so the text received is the whole message.
                                    Using peer = listener.AcceptTcpClient(), reader As New IO.StreamReader(peer.GetStream())
                                        Return reader.ReadToEnd()
                                    End Using
                                End Function)

        Dim sender As New TCPConnectionMessageSender(DebugMode.Off)
        Assert.True(sender.SendMessage("127.0.0.1", port, "PLAYER 1 PLAY", TimeSpan.FromSeconds(10), True))
        Assert.True(peerText.Wait(TimeSpan.FromSeconds(10)))
        ' The message arrives followed by a single NUL character as its terminator.
        Assert.Equal("PLAYER 1 PLAY" & vbNullChar, peerText.Result)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub SendMessageToAClosedPortFailsAfterTheTimeout()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        ' Stopping the listener leaves a port on which nothing is listening.
        listener.Stop()

        Dim watch = Stopwatch.StartNew()
        Assert.False(New TCPConnectionMessageSender(DebugMode.Off).SendMessage("127.0.0.1", port, "PING", TimeSpan.FromSeconds(1), True))
        ' The failure must come no earlier than about the one-second timeout, so a refused
        ' connection is not reported at once.
        Assert.InRange(watch.Elapsed, TimeSpan.FromSeconds(0.9), TimeSpan.FromSeconds(10))
    End Sub

    <Fact>
    Public Sub SendMessageToAnOutOfRangePortFailsAtOnce()
        Dim watch = Stopwatch.StartNew()
        ' Port 70000 is above the TCP maximum of 65535. The call must fail within five seconds
        ' although the timeout is ten, so the port is rejected before any wait.
        Assert.False(New TCPConnectionMessageSender(DebugMode.Off).SendMessage("127.0.0.1", 70000, "PING", TimeSpan.FromSeconds(10), True))
        Assert.InRange(watch.Elapsed, TimeSpan.Zero, TimeSpan.FromSeconds(5))
    End Sub

End Class

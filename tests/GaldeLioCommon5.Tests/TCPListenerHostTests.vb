Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' TCPListenerHost on a free port, with a client on loopback.
''' </summary>
Public Class TCPListenerHostTests

    ''' <summary>
    ''' This is the upper bound for every wait on the host, so a failure ends the test instead of
    ''' hanging it.
    ''' </summary>
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)

    <Fact>
    Public Sub WelcomesAClientAndHandsOnEachLine()
        ' A listener on port 0 gets a free port. It is released at once so the host can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim host As New TCPListenerHost(port) With {.WelcomeMessage = "+Connected"}
        Dim received As New BlockingCollection(Of String)
        ' The handler records each message and answers on the same client's stream with "OK " in
        ' front of it.
        AddHandler host.MessagesReceived, Async Sub(s, e)
                                              For Each message As String In e.Messages
                                                  received.Add(message)
                                                  Await s.SendMessageAsync(e.Client.GetStream(), "OK " & message)
                                              Next
                                          End Sub
        host.Startup()
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                ' The welcome message is sent as soon as the client connects, ahead of any reply.
                Assert.Equal("+Connected", reader.ReadLine())
                ' One command is split across two writes and is followed by a second command
                ' ending in LF only. The host must therefore join partial data and accept both
                ' CRLF and LF as line ends.
                writer.Write("PLAYER 1 PL")
                writer.Write("AY" & vbCrLf & "STATUS" & vbLf)

                Dim message As String = Nothing
                Assert.True(received.TryTake(message, Wait))
                Assert.Equal("PLAYER 1 PLAY", message)
                Assert.True(received.TryTake(message, Wait))
                Assert.Equal("STATUS", message)
                ' The answer is read with ReadLine, so the reply must be ended by a line break.
                Assert.Equal("OK PLAYER 1 PLAY", reader.ReadLine())
            End Using
        Finally
            host.Shutdown()
        End Try
        ' After Shutdown the host reports NotStarted again.
        Assert.Equal(TCPListenerHost.StatusEnum.NotStarted, host.Status)
    End Sub

End Class

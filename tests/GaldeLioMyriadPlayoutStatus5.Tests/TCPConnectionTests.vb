Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' TCPConnection against a loopback peer that the test starts on a free port.
''' </summary>
Public Class TCPConnectionTests

    ''' <summary>
    ''' One timeout for every wait, so a hung connection fails the test instead of blocking it.
    ''' </summary>
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' Reads a byte at a time; NUL (0) or end of stream (-1) both end the text, and each byte is
    ''' one character, which is enough for ASCII.
    ''' </summary>
    Private Shared Function ReadUntilNul(stream As NetworkStream) As String
        Dim text As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b <= 0 Then Return text.ToString()
            text.Append(ChrW(b))
        Loop
    End Function

    <Fact>
    Public Sub ConnectsFramesMessagesSendsAndDisconnects()
        ' Port 0 lets the OS choose a free port, read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port

        Dim received As New BlockingCollection(Of String)
        Dim disconnected As New ManualResetEventSlim(False)
        Dim connection As New TCPConnection(DebugMode.Off)
        ' Messages with this prefix keep an inner NUL, as the third message shows: it comes back
        ' whole, with the NUL between its parts.
        connection.SpecialHandlingXMLPrefixes.Add("X,")
        AddHandler connection.MessageReceived, Sub(s, e) received.Add(e.MessageText)
        AddHandler connection.Disconnected, Sub(s, e) disconnected.Set()

        ' Started before AcceptTcpClientAsync; the pending connection waits in the listener's
        ' backlog until it is accepted.
        connection.StartConnectionAsync("127.0.0.1", port, True)
        Dim acceptTask = listener.AcceptTcpClientAsync()
        Assert.True(acceptTask.Wait(Wait))
        Using peer As TcpClient = acceptTask.Result
            Dim stream As NetworkStream = peer.GetStream()
            ' "HELLO" is split across two writes 100 ms apart, so frames must be joined across
            ' reads; the "-SNDACK 4" frame never reaches MessageReceived.
            Dim greeting As Byte() = Encoding.ASCII.GetBytes(
                "+CONNECTED Stand-in server 1" & vbNullChar & "-SNDACK 4" & vbNullChar & "HEL")
            stream.Write(greeting, 0, greeting.Length)
            Dim rest As Byte() = Encoding.ASCII.GetBytes(
                "LO" & vbNullChar & "X,<status id=1><a>1</a>" & vbNullChar & "<b/></status>" & vbNullChar)
            Thread.Sleep(100)
            stream.Write(rest, 0, rest.Length)

            Dim message As String = Nothing
            Assert.True(received.TryTake(message, Wait))
            Assert.Equal("+CONNECTED Stand-in server 1", message)
            Assert.True(received.TryTake(message, Wait))
            Assert.Equal("HELLO", message)
            Assert.True(received.TryTake(message, Wait))
            Assert.Equal("X,<status id=1><a>1</a>" & vbNullChar & "<b/></status>", message)
            ' ServerInformation is the text after "+CONNECTED ".
            Assert.Equal("Stand-in server 1", connection.ServerInformation)
            ' A greeting with no server information keeps the link.
            stream.Write(Encoding.ASCII.GetBytes("+CONNECTED" & vbNullChar), 0, 11)
            Assert.True(received.TryTake(message, Wait))
            Assert.Equal("", connection.ServerInformation)
            Assert.Equal(TCPConnection.StatusEnum.Connected, connection.Status)

            ' The peer reads up to a NUL, so each send must end with one.
            Assert.True(connection.SendMessage("PING", True))
            Assert.Equal("PING", ReadUntilNul(stream))
            Assert.True(connection.SendMessageAsync("PONG", True, Nothing).Wait(Wait))
            Assert.Equal("PONG", ReadUntilNul(stream))

            connection.StopConnection()
            Assert.True(disconnected.Wait(Wait))
            Assert.Equal(TCPConnection.StatusEnum.Disconnected, connection.Status)
            ' Nothing beyond the four expected messages was raised, neither for the SNDACK frame
            ' nor by the stop.
            Assert.Equal(0, received.Count)
        End Using
        listener.Stop()
    End Sub

    <Fact>
    Public Sub ClosedPortNeverConnectsAndRefusesToSend()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        ' Stopping the listener frees the port, so the connection attempt is refused.
        listener.Stop()

        Dim connection As New TCPConnection(DebugMode.Off)
        Dim connected As Boolean
        AddHandler connection.Connected, Sub(s, e) connected = True
        connection.StartConnectionAsync("127.0.0.1", port, True)
        ' A fixed 500 ms for the attempt to fail; there is no event to wait on.
        Thread.Sleep(500)

        Assert.False(connected)
        Assert.NotEqual(TCPConnection.StatusEnum.Connected, connection.Status)
        Assert.False(connection.SendMessage("PING", True))
        ' The async send gives False rather than faulting.
        Assert.False(connection.SendMessageAsync("PING", True, Nothing).Result)
        connection.StopConnection()
    End Sub

End Class

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The Myriad Network link (MyriadNetConnectionBase) against a server that the test runs on a free
''' loopback port.
''' </summary>
Public Class NetworkConnectionTests

    ''' <summary>
    ''' This is the time limit for every wait, including the stream's read timeout.
    ''' </summary>
    Private Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' A link that asks for the split groups once it has control, and keeps what it is told.
    ''' </summary>
    Private Class TestLink
        Inherits MyriadNetConnectionBase

        ''' <summary>
        ''' Server messages and a marker for the end of control are collected here from the link's
        ''' threads.
        ''' </summary>
        Public ReadOnly Received As New BlockingCollection(Of String)

        Public Sub New(stationId As Integer)
            MyBase.New(stationId)
        End Sub

        Public Overrides ReadOnly Property NetworkType As NetworkTypeEnum = NetworkTypeEnum.Standard

        ''' <summary>
        ''' The test expects this request right after it sends +CONFIRMED.
        ''' </summary>
        Protected Overrides Sub DoControlGrantedWork()
            SendMessage("GET CG INS,INUSE")
        End Sub

        Protected Overrides Sub DoControlEndedWork()
            Received.Add("(control ended)")
        End Sub

        Protected Overrides Sub DoProcessRecievedMessageWork(messageText As String)
            Received.Add(messageText)
        End Sub
    End Class

    ''' <summary>
    ''' Messages are ASCII ending in a NUL byte, in both directions.
    ''' </summary>
    Private Shared Sub Send(stream As NetworkStream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text & vbNullChar)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reading stops at the NUL terminator, or at end of stream (−1), and returns what was read so
    ''' far.
    ''' </summary>
    Private Shared Function Receive(stream As NetworkStream) As String
        Dim text As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b <= 0 Then Return text.ToString()
            text.Append(ChrW(b))
        Loop
    End Function

    ''' <summary>
    ''' The test fails if nothing arrives within Wait.
    ''' </summary>
    Private Shared Function TakeWithin(Of T)(items As BlockingCollection(Of T)) As T
        Dim item As T = Nothing
        Assert.True(items.TryTake(item, Wait), "nothing came")
        Return item
    End Function

    <Fact>
    Public Sub ExchangesMessagesReportsItsStatusAndReconnects()
        ' Port 0 lets the system pick a free port, which the link settings then read back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim link As New TestLink(7) With {
            .Settings = New StationConnectionSettings With {.Enabled = True, .ComputerAddress = "127.0.0.1", .ComputerPort = CType(listener.LocalEndpoint, IPEndPoint).Port}}
        Dim statuses As New BlockingCollection(Of MyriadNetConnectionBase.StatusEnum)
        AddHandler link.StatusChangedEvent, Sub(s, newStatus) statuses.Add(newStatus)
        Try
            link.RequestConnection(True)

            ' The server drops the link after the first round; the link connects again by itself.
            For round = 1 To 2
                ' Each round accepts the link, sends the welcome, expects HELLO with station id 7,
                ' confirms, expects the split-groups request, then checks that a server message
                ' reaches the link.
                Dim accept As Task(Of TcpClient) = listener.AcceptTcpClientAsync()
                Assert.True(accept.Wait(Wait), "no connection")
                ' The Using block closes the client at the end of each round; the link reports the
                ' end of control and connects again by itself for the next round.
                Using client As TcpClient = accept.Result
                    Dim stream As NetworkStream = client.GetStream()
                    ' Without the read timeout, Receive would hang forever if the link never
                    ' answered.
                    stream.ReadTimeout = CInt(Wait.TotalMilliseconds)
                    Send(stream, "+CONNECTED test server")
                    Assert.Equal("HELLO 7", Receive(stream))
                    Send(stream, "+CONFIRMED")
                    Assert.Equal("GET CG INS,INUSE", Receive(stream))
                    Assert.True(link.IsConnected)
                    Send(stream, "LOG EDITED")
                    Assert.Equal("LOG EDITED", TakeWithin(link.Received))
                End Using
                Assert.Equal("(control ended)", TakeWithin(link.Received))
            Next

            ' Each round produces these five statuses in this order, so two rounds give ten.
            Dim oneRound = {MyriadNetConnectionBase.StatusEnum.Connecting, MyriadNetConnectionBase.StatusEnum.Connected,
                            MyriadNetConnectionBase.StatusEnum.HelloReceived, MyriadNetConnectionBase.StatusEnum.Confirmed,
                            MyriadNetConnectionBase.StatusEnum.Disconnected}
            Assert.Equal(oneRound.Concat(oneRound), Enumerable.Range(1, 10).Select(Function(i) TakeWithin(statuses)))
        Finally
            ' Releasing in Finally stops reconnection attempts, and afterwards the status must be
            ' Disconnected.
            link.ReleaseConnection()
            listener.Stop()
        End Try
        Assert.Equal(MyriadNetConnectionBase.StatusEnum.Disconnected, link.Status)
    End Sub

End Class

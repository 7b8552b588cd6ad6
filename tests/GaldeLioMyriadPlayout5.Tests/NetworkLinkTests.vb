Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' 006's Myriad Network and OCP links, made as its Application makes them on station open and
''' connected as its main window does, against a server the test runs on a free loopback port.
''' </summary>
Public Class NetworkLinkTests

    ''' <summary>
    ''' The server's end of one connection: messages are ended by a null character.
    ''' </summary>
    Friend NotInheritable Class Peer
        Implements IDisposable

        ''' <summary>
        ''' Dispose closes this client, which ends the link's connection from the server side and is
        ''' what makes the link reconnect in the next round.
        ''' </summary>
        Private ReadOnly _Client As TcpClient
        Private ReadOnly _Stream As NetworkStream

        Public Sub New(listener As TcpListener)
            Dim accept = listener.AcceptTcpClientAsync()
            Assert.True(accept.Wait(MixerTests.Wait), "no connection")
            _Client = accept.Result
            _Stream = _Client.GetStream()
            ' With a read time-out set, ReadByte throws an IOException once Wait passes with no
            ' byte, so a link that never sends fails the test instead of blocking Receive.
            _Stream.ReadTimeout = CInt(MixerTests.Wait.TotalMilliseconds)
        End Sub

        Public Sub Send(text As String)
            Dim bytes = Encoding.ASCII.GetBytes(text & vbNullChar)
            _Stream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Function Receive() As String
            Dim text As New StringBuilder
            Do
                Dim b = _Stream.ReadByte()
                ' Both a null byte (0) and end of stream (-1) end the message, so a closed
                ' connection returns whatever was read so far, possibly "". ChrW per byte is only
                ' right for ASCII text.
                If b <= 0 Then Return text.ToString()
                text.Append(ChrW(b))
            Loop
        End Function

        ''' <summary>
        ''' Greets the link and confirms its station, as the server does; returns what it asks then.
        ''' </summary>
        Public Function Confirm(stationId As Integer) As String
            ' The order of the handshake matters: the link answers +CONNECTED with HELLO and its
            ' station id, and after +CONFIRMED it sends two requests, which are joined with "/" so
            ' one assert can check both.
            Send("+CONNECTED test server")
            Assert.Equal($"HELLO {stationId}", Receive())
            Send("+CONFIRMED")
            Return Receive() & "/" & Receive()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Client.Close()
        End Sub
    End Class

    Private Shared Function Connect(link As MyriadNetConnectionBase, listener As TcpListener) As BlockingCollection(Of MyriadNetConnectionBase.StatusEnum)
        Dim statuses As New BlockingCollection(Of MyriadNetConnectionBase.StatusEnum)
        ' The handler is attached before connecting, so the first status, Connecting, is not
        ' missed.
        AddHandler link.StatusChangedEvent, Sub(s, status) statuses.Add(status)
        ' The port is read back from the listener, which was bound to port 0 so that the system
        ' could pick a free one.
        link.Settings = New StationConnectionSettings With {.Enabled = True, .ComputerAddress = "127.0.0.1", .ComputerPort = CType(listener.LocalEndpoint, IPEndPoint).Port}
        link.ReleaseConnection()
        link.RequestConnection(True)
        Return statuses
    End Function

    Private Shared Function Take(Of T)(items As BlockingCollection(Of T)) As T
        Dim item As T = Nothing
        ' Fails after Wait rather than returning the default value of T.
        Assert.True(items.TryTake(item, MixerTests.Wait), "nothing came")
        Return item
    End Function

    <Fact>
    Public Sub MyriadNetworkExchangesSplitMessagesAndReconnects()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim link As New MyriadNetConnection(21)
        Dim notices As New BlockingCollection(Of String)
        AddHandler link.SplitGroupNotification, Sub(s, e) notices.Add($"{e.NotificationType} {e.GroupId}")
        AddHandler link.AdvertLogEdited, Sub(s, e) notices.Add("log edited")
        Dim statuses = Connect(link, listener)
        Try
            ' The server closes each connection at the end of its Using block; the second round
            ' shows that the link reconnects on its own and runs through the same handshake again.
            For round = 1 To 2
                Using peer As New Peer(listener)
                    Assert.Equal("GET CGR INS/GET CG INS,INUSE", peer.Confirm(21))
                    Assert.True(link.IsConnected)
                    peer.Send("CG PLAYED 12")
                    ' A "CG PLAYED" message arrives as a Started notification carrying group 12.
                    Assert.Equal("Started 12", Take(notices))
                    peer.Send("LOG EDITED")
                    Assert.Equal("log edited", Take(notices))
                    ' PlaySplitGroup returns True only when the link can send; after Shutdown the
                    ' same call returns False.
                    Assert.True(link.PlaySplitGroup(3))
                    Assert.Equal("CG PLAY 3", peer.Receive())
                    ' The cue time is sent in UTC, to the second, in the sortable form that ends
                    ' in Z.
                    Assert.True(link.CueAdvertBreak(New Date(2026, 12, 15, 9, 0, 0, DateTimeKind.Utc)))
                    Assert.Equal("LOG CUE 2026-12-15T09:00:00Z", peer.Receive())
                End Using
            Next
            Dim oneRound = {MyriadNetConnectionBase.StatusEnum.Connecting, MyriadNetConnectionBase.StatusEnum.Connected,
                            MyriadNetConnectionBase.StatusEnum.HelloReceived, MyriadNetConnectionBase.StatusEnum.Confirmed,
                            MyriadNetConnectionBase.StatusEnum.Disconnected}
            ' Exactly ten statuses are taken, five for each connection, and the last of each is
            ' Disconnected, raised when the server closes.
            Assert.Equal(oneRound.Concat(oneRound), Enumerable.Range(1, 10).Select(Function(i) Take(statuses)))
        Finally
            link.Shutdown()
            listener.Stop()
        End Try
        Assert.False(link.PlaySplitGroup(3))
    End Sub

    <Fact>
    Public Sub OcpAnswersGetInformationWithTheStationsShowAndItems()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim link As New OcpConnection(22)
        ' Station 22's show is set through the shared per-station information before the link
        ' connects, and the answer to get_information reads it back.
        With MyriadNetConnectionBase.GetStationCurrentInfo(22).ShowInformation
            .Reference = "H9"
            .Title = "Breakfast"
        End With
        ' The returned status collection is not needed here; only the final Status is checked
        ' after Shutdown.
        Connect(link, listener)
        Try
            Using peer As New Peer(listener)
                Assert.Equal("GET CGR INS/GET CG INS,INUSE", peer.Confirm(22))
                peer.Send("get_information now")
                ' The answer comes as two messages: the current hour as reference|title, then the
                ' current items, which carry nothing after the message name here.
                Assert.Equal("SET LOG CURRENTHOUR,H9|Breakfast", peer.Receive())
                Assert.Equal("SET LOG CURRENTITEMS", peer.Receive())
            End Using
        Finally
            link.Shutdown()
            listener.Stop()
        End Try
        Assert.Equal(MyriadNetConnectionBase.StatusEnum.Disconnected, link.Status)
    End Sub

End Class

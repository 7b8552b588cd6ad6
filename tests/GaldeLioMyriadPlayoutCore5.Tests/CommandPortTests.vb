Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadMediaEngineCore5
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Commands sent to a processor's TCP and UDP command ports, wired as the playout program's
''' processor wires them, reach the processor; the TCP port answers with the result as JSON.
''' </summary>
Public Class CommandPortTests

    ''' <summary>
    ''' Runs each script as one step whose value is the script's text; records what it was sent.
    ''' </summary>
    Private Class EchoExecutioner
        Inherits ExecutionerBase

        ''' <summary>
        ''' PortProcessor.PerformCommand sets this to itself, and PerformCommandInternal casts it to
        ''' PortProcessor, so it must hold one.
        ''' </summary>
        Public Overrides Property Processor As ProcessorBase

        ''' <summary>
        ''' The echo records the source and the trimmed text, then returns an Ok result whose return
        ''' value is that trimmed text; only when setFinalResult is True is the result stored and
        ''' the status set to Complete.
        ''' </summary>
        Public Overrides Function PerformCommandInternal(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As PerformResult
            Status = StatusEnum.Executing
            ' Trimming keeps line endings and padding out of the record the test compares against.
            DirectCast(Processor, PortProcessor).Received.Add($"{source}:{commandText.Trim()}")
            Dim r As New PerformResult(PerformResult.ResultEnum.Ok, "", commandText.Trim()) With {.CommandText = commandText}
            If setFinalResult Then
                Result = r
                Status = StatusEnum.Complete
            End If
            Return r
        End Function
    End Class

    ''' <summary>
    ''' A processor that runs every command through an EchoExecutioner and opens a TCP and a UDP
    ''' command port, so the test can see what arrives through each.
    ''' </summary>
    Private Class PortProcessor
        Inherits ProcessorBase

        ''' <summary>
        ''' Commands are recorded on the listener and receive threads, so a BlockingCollection lets
        ''' the test wait for each one with a timeout.
        ''' </summary>
        Public ReadOnly Received As New Concurrent.BlockingCollection(Of String)
        ''' <summary>
        ''' WithEvents is needed for the Handles clause on _TcpListenerHost_MessagesReceived to
        ''' receive MessagesReceived.
        ''' </summary>
        Private WithEvents _TcpListenerHost As TCPListenerHost
        Private _UdpClient As UdpClient

        ''' <summary>
        ''' Each command gets a fresh EchoExecutioner bound to this processor; the executioner is
        ''' returned after DoCommand has run the text.
        ''' </summary>
        Public Overrides Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
            Dim executioner As New EchoExecutioner With {.Processor = Me}
            executioner.DoCommand(True, commandText, source, sourceReference)
            Return executioner
        End Function

        Public Overrides Function PerformMediaItemCommand(item As MediaItem, Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As ExecutionerBase
            ' No media item is sent here.
            Return Nothing
        End Function

        ''' <summary>
        ''' The TCP host starts first and greets every client with "+Connected", which is the first
        ''' line the test reads. UDP is then bound on all addresses at its configured port, and the
        ''' receive loop starts without being awaited.
        ''' </summary>
        Public Sub Start(connections As PlayoutSettingsCore.ConnectionSettings)
            _TcpListenerHost = New TCPListenerHost(connections.CmdProcessorTcpListenerPort) With {.WelcomeMessage = "+Connected"}
            _TcpListenerHost.Startup()
            _UdpClient = New UdpClient(New IPEndPoint(IPAddress.Any, connections.CmdProcessorUdpListenerPort))
            ReceiveUdpAsync()
        End Sub

        ''' <summary>
        ''' Closing the UDP client makes the pending ReceiveAsync throw ObjectDisposedException,
        ''' which ends ReceiveUdpAsync quietly.
        ''' </summary>
        Public Sub [Stop]()
            _TcpListenerHost.Shutdown()
            _UdpClient.Close()
        End Sub

        ''' <summary>
        ''' All messages from one event are joined with CRLF into one script. The result is sent
        ''' back as JSON on the same client's stream, which the test reads as a single line.
        ''' </summary>
        Private Async Sub _TcpListenerHost_MessagesReceived(sender As TCPListenerHost, e As TCPListenerHost.MessagesReceivedEventArgs) Handles _TcpListenerHost.MessagesReceived
            Dim result = Await PerformCommandAsync(String.Join(vbCrLf, e.Messages), "", CommandSourceEnum.TCPPort, 0)
            Await sender.SendMessageAsync(e.Client.GetStream(), JsonConvert.SerializeObject(result))
        End Sub

        ''' <summary>
        ''' Each datagram is decoded as ASCII and run with the COMPort source, and its result is
        ''' dropped; the loop ends only when Stop closes the client.
        ''' </summary>
        Private Async Sub ReceiveUdpAsync()
            Try
                Do
                    Dim datagram = Await _UdpClient.ReceiveAsync()
                    Await PerformCommandAsync(Encoding.ASCII.GetString(datagram.Buffer), "", CommandSourceEnum.COMPort, 0)
                Loop
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class

    <Fact>
    Public Sub CommandsReachTheProcessorAndTheTcpAnswerComesBack()
        ' Free ports are taken for both protocols, so the test does not collide with anything else
        ' listening.
        Dim connections As New PlayoutSettingsCore.ConnectionSettings With {.CmdProcessorTcpListenerPort = TestService.FreePort(), .CmdProcessorUdpListenerPort = TestService.FreePort(SocketType.Dgram)}
        Dim processor As New PortProcessor
        processor.Start(connections)
        Try
            Using client As New TcpClient("127.0.0.1", connections.CmdProcessorTcpListenerPort),
                  reader As New IO.StreamReader(client.GetStream()),
                  writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True}
                Assert.Equal("+Connected", reader.ReadLine())
                ' The command ends with a carriage return only; the EchoExecutioner trims before
                ' it records and returns the text.
                writer.Write("Players.Play(-1,1)" & vbCr)
                Dim answer = JObject.Parse(reader.ReadLine())
                ' The result enum is serialised as its integer value, and ReturnValue is the
                ' script text that the echo returns.
                Assert.Equal(CInt(PerformResult.ResultEnum.Ok), answer("Result").Value(Of Integer)())
                Assert.Equal("Players.Play(-1,1)", answer("ReturnValue").Value(Of String)())
            End Using
            Dim received As String = Nothing
            ' The record is added on another thread, so the test waits up to 5 s for it.
            Assert.True(processor.Received.TryTake(received, 5000))
            Assert.Equal("TCPPort:Players.Play(-1,1)", received)

            Using udp As New UdpClient()
                ' The datagram has no line ending; the processor tags UDP commands with the
                ' COMPort source.
                Dim datagram = Encoding.ASCII.GetBytes("Qae.Go(0)")
                udp.Send(datagram, datagram.Length, "127.0.0.1", connections.CmdProcessorUdpListenerPort)
            End Using
            Assert.True(processor.Received.TryTake(received, 5000))
            Assert.Equal("COMPort:Qae.Go(0)", received)
        Finally
            ' Stopping in Finally frees both ports even when an assertion fails.
            processor.Stop()
        End Try
    End Sub

End Class

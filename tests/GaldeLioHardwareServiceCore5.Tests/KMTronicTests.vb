Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' 002-12: the KMTronic 8-relay board over LAN (UDP) and USB (a serial port).
''' </summary>
Public Class KMTronicTests

    ''' <summary>
    ''' The board on loopback: it answers the state query with relay 3 on, then takes the relays
    ''' a client switches.
    ''' </summary>
    <Fact>
    Public Sub OverLanTheRelayStatesAreReadAndWritten()
        ' The board's UDP port is chosen free before the board binds it; the service later gets it
        ' as lanUdpDestinationPort, and a second free port as its own source port.
        Dim boardPort As Integer = TestService.FreePort(SocketType.Dgram)
        ' Each datagram the board receives is queued here in arrival order, so the test can take
        ' the service's messages one at a time, each with a time limit.
        Dim received As New Concurrent.BlockingCollection(Of String)
        Using board As New UdpClient(New IPEndPoint(IPAddress.Loopback, boardPort))
            ' The receive loop ends only when Receive throws, which happens once the Using block
            ' disposes the board; the filter catches just those two exception kinds, and
            ' IsBackground keeps the thread from holding the test process open.
            Dim answering As New Thread(Sub()
                                            Try
                                                Do
                                                    Dim sender As IPEndPoint = Nothing
                                                    Dim text As String = Encoding.ASCII.GetString(board.Receive(sender))
                                                    If text = "FF0000" Then board.Send(Encoding.ASCII.GetBytes("00100000"), 8, sender)
                                                    received.Add(text)
                                                Loop
                                            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                                            End Try
                                        End Sub) With {.IsBackground = True}
            answering.Start()
            ' The service reaches the loopback board by LAN, sending from its own free port to the
            ' board's port.
            Dim kmtronic = TestService.Device(HardwareDeviceTypeEnum.KMTronic, 501, parameters:=New XElement("additionalParameters",
                New XElement("deviceType", CInt(KMTronicDevice.DeviceTypeEnum.LAN)), New XElement("portName", ""), New XElement("lanIpAddress", "127.0.0.1"),
                New XElement("lanUdpSourcePort", TestService.FreePort(SocketType.Dgram)), New XElement("lanUdpDestinationPort", boardPort)))
            Using service = New TestService().WithConfig({kmtronic}).Start()
                Dim client = service.Connect()
                Dim text As String = Nothing
                ' The first message the service sends after it starts is the state query.
                Assert.True(received.TryTake(text, TestService.Wait))
                Assert.Equal("FF0000", text)
                Assert.True(TestService.WaitUntil(Function() client.LineState(501, 3) = HardwareLineStateEnum.Set))

                Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(501, 1, HardwareLineStateEnum.Set))
                Assert.True(received.TryTake(text, TestService.Wait))
                ' Relay 1 is set while relay 3 is still on from the query, so the mask is 1 + 4 =
                ' 5.
                Assert.Equal("FFE005", text)
                Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(501, 3, HardwareLineStateEnum.Clear))
                Assert.True(received.TryTake(text, TestService.Wait))
                ' Clearing relay 3 leaves only relay 1, so the mask is 1.
                Assert.Equal("FFE001", text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The board at the far end of a serial pty pair (socat): it answers FF 09 00 with one byte a
    ''' relay, and takes FF 0A mask.
    ''' </summary>
    <Fact>
    Public Sub OverUsbTheRelayStatesAreReadAndWritten()
        ' A fresh folder holds the two pty links, so runs do not clash; it is deleted in Finally.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim devicePort As String = IO.Path.Combine(folder, "kmtronic")
        Dim boardPort As String = IO.Path.Combine(folder, "board")
        ' socat joins two raw ptys without echo, so bytes the device writes to one link come out
        ' of the other, where the test plays the board.
        Using socat As Process = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={devicePort} pty,raw,echo=0,link={boardPort}") With {.UseShellExecute = False})
            Try
                ' socat creates the links after it starts, so the test waits for both to exist
                ' before opening them.
                Assert.True(TestService.WaitUntil(Function() IO.File.Exists(devicePort) AndAlso IO.File.Exists(boardPort)))
                Using board As SerialPort = OpenPort(boardPort)
                    Dim device As New KMTronicDevice With {.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB, .PortName = devicePort}
                    If Not device.Open() Then
                        ' If the device cannot open its pty itself, its private serial port field
                        ' is given a port from OpenPort, so the rest of the test can still drive
                        ' it.
                        GetType(KMTronicDevice).GetField("_SerialPort", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(device, OpenPort(devicePort))
                    End If

                    Dim answering = Task.Run(Sub()
                                                 ' The task first checks for the three-byte state
                                                 ' query, then replies with eight bytes, one per
                                                 ' relay; only the third byte is nonzero.
                                                 Assert.Equal(New Byte() {&HFF, &H9, &H0}, ReadBytes(board, 3))
                                                 ' At 9600 baud the reply arrives in more than one read.
                                                 board.Write({0, 0, 1, 0}, 0, 4)
                                                 ' The pause splits the reply across two writes, so
                                                 ' the device has to gather it over more than one
                                                 ' read.
                                                 Thread.Sleep(20)
                                                 board.Write({0, 0, 0, 0}, 0, 4)
                                             End Sub)
                    Thread.Sleep(200)
                    device.ReadInputs()
                    ' Wait returns False on time-out and throws if an assertion inside the task
                    ' failed, so the board's own checks count toward the test's result.
                    Assert.True(answering.Wait(TestService.Wait))
                    ' Lines(0) to Lines(2) are relays 1 to 3, and only the third byte was 1.
                    Assert.Equal({False, False, True}, device.Lines.Take(3).Select(Function(l) l.IsOn))

                    device.Lines(0).State = HardwareLineStateEnum.Set
                    device.WriteOutputs()
                    ' Lines(0) is relay 1; relay 3 is still on from the read, so the mask written
                    ' after FF 0A is 1 + 4 = 5.
                    Assert.Equal(New Byte() {&HFF, &HA, 5}, ReadBytes(board, 3))
                    device.Close()
                End Using
            Finally
                ' socat is stopped and the folder removed even when an assertion above has failed.
                socat.Kill()
                IO.Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' SerialPort.Read may return fewer bytes than asked for, so this loops until count bytes have
    ''' arrived; a silent port makes Read throw once ReadTimeout passes. With a count of 0, the
    ''' array is empty and nothing is read.
    ''' </summary>
    Private Shared Function ReadBytes(port As SerialPort, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim total As Integer = 0
        While total < count
            total += port.Read(buffer, total, count - total)
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Opens a pty as a serial port. Mono's SerialPort.Open cannot: it also sets DTR and RTS, which
    ''' a pty does not have. So the port is opened as SerialPort opens it, without those two signals.
    ''' </summary>
    Private Shared Function OpenPort(path As String) As SerialPort
        Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Dim streamType As Type = GetType(SerialPort).Assembly.GetType("System.IO.Ports.SerialPortStream", True)
        ' GetUninitializedObject skips the stream's constructor, which, as the summary says, would
        ' set DTR and RTS; the fields that constructor would fill are set by hand below.
        Dim stream As Object = FormatterServices.GetUninitializedObject(streamType)
        Dim fd As Integer = CInt(streamType.GetMethod("open_serial", Hidden).Invoke(Nothing, {path}))
        ' open_serial returns -1 when the path cannot be opened.
        Assert.NotEqual(-1, fd)
        ' The settings are 9600 baud, 8 data bits, no parity, one stop bit and no handshake;
        ' set_attributes reports success as a Boolean.
        Assert.True(CBool(streamType.GetMethod("set_attributes", Hidden).Invoke(Nothing, {fd, 9600, Parity.None, 8, StopBits.One, Handshake.None})))
        streamType.GetField("fd", Hidden).SetValue(stream, fd)
        streamType.GetField("read_timeout", Hidden).SetValue(stream, 50)
        streamType.GetField("write_timeout", Hidden).SetValue(stream, 50)

        Dim port As New SerialPort(path)
        ' SerialPort reads and writes through its stream field, and setting is_open to True lets
        ' those calls through without Open.
        GetType(SerialPort).GetField("stream", Hidden).SetValue(port, stream)
        GetType(SerialPort).GetField("is_open", Hidden).SetValue(port, True)
        ' The port's ReadTimeout is the test's general wait, so ReadBytes waits as long as the
        ' other waits in the test do.
        port.ReadTimeout = CInt(TestService.Wait.TotalMilliseconds)
        Return port
    End Function

End Class

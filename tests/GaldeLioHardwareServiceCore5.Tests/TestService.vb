Imports System.Collections.Concurrent

' The tests start servers and bind fixed ports (the AEQ receiver's 2001), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A Hardware Service for one test: its own profile, its configuration file and a free loopback
''' port, started the way the host program starts it. Disposing stops it and deletes the profile.
''' </summary>
Friend NotInheritable Class TestService
    Implements IDisposable

    Public Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(5)

    Public ReadOnly Profile As String = "HardwareServiceTests-" & Guid.NewGuid().ToString("N")
    Public ReadOnly Port As Integer = FreePort()
    Public Server As New HardwareServer
    Private ReadOnly _Clients As New List(Of TestClient)
    Private _Started As Boolean

    ''' <summary>
    ''' Where the service keeps the profile's configuration, as it builds the path.
    ''' </summary>
    Public ReadOnly Property ConfigPath As String
        Get
            Return ___BRGeneral.GetLocalFilesDirectory(Profile) & "\Hardware Service v5\HardwareService5.xml"
        End Get
    End Property

    Private Shared ReadOnly _Ports As New Random(Guid.NewGuid().GetHashCode())

    ''' <summary>
    ''' A free port below the ephemeral range (32768 up), so that no outgoing connection of another
    ''' test run takes it before the server listens on it.
    ''' </summary>
    Public Shared Function FreePort(Optional type As SocketType = SocketType.Stream) As Integer
        Do
            Using socket As New Socket(AddressFamily.InterNetwork, type, If(type = SocketType.Stream, ProtocolType.Tcp, ProtocolType.Udp))
                Dim port As Integer = 20000 + _Ports.Next(12000)
                Try
                    socket.Bind(New IPEndPoint(IPAddress.Loopback, port))
                    Return port
                Catch ex As SocketException
                End Try
            End Using
        Loop
    End Function

    ''' <summary>
    ''' Writes the configuration file: this service's port, the devices and the patch bay.
    ''' </summary>
    Public Function WithConfig(devices As IEnumerable(Of XElement), Optional patchBay As XElement = Nothing) As TestService
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ConfigPath.Replace("\", "/")))
        Dim config As New XElement("galdeLio.HardwareService5",
                                   New XElement("tcpPort", Port),
                                   New XElement("latency", 50),
                                   New XElement("devices", devices),
                                   If(patchBay, New XElement("patchBay")))
        IO.File.WriteAllText(ConfigPath, config.ToString())
        Return Me
    End Function

    Public Function Start() As TestService
        Assert.True(Server.StartServer(Profile, New RemoteEndpointBehavior))
        _Started = True
        Return Me
    End Function

    ''' <summary>
    ''' A client connected over net.tcp on loopback, registered unless told not to be.
    ''' </summary>
    Public Function Connect(Optional register As Boolean = True, Optional reference As String = Nothing) As TestClient
        Dim client As New TestClient(Port)
        _Clients.Add(client)
        If register Then Assert.Equal(HardwareReturnCodeEnum.OK, client.Register(If(reference, "Test client " & _Clients.Count)))
        Return client
    End Function

    Public Sub [Stop]()
        For Each client In _Clients
            client.Dispose()
        Next
        If _Started Then Server.StopServer()
        _Started = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        Server.Dispose()
        Dim folder As String = ___BRGeneral.GetLocalFilesDirectory(Profile)
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
    End Sub

#Region "Configuration elements"

    Public Shared Function Device(type As HardwareDeviceTypeEnum, reference As Integer, Optional enabled As Boolean = True,
                                  Optional parameters As XElement = Nothing, Optional handle As Integer = 0) As XElement
        Return New XElement("device",
                            New XElement("deviceType", CInt(type)),
                            New XElement("deviceHandle", handle),
                            New XElement("deviceReference", reference),
                            New XElement("description", type.ToString() & " " & reference),
                            New XElement("availability", CInt(If(enabled, AvailabilityEnum.Enabled, AvailabilityEnum.Disabled))),
                            If(parameters, New XElement("additionalParameters")))
    End Function

    Public Shared Function SetAvailabilityOf(device As XElement, enabled As Boolean) As XElement
        device.Element("availability").Value = CInt(If(enabled, AvailabilityEnum.Enabled, AvailabilityEnum.Disabled)).ToString()
        Return device
    End Function

    Public Shared Function Vnd(reference As Integer, Optional tcpListenPort As Integer = 0, Optional udpListenPort As Integer = 0,
                               Optional tcpConnectPort As Integer = 0, Optional udpSendPort As Integer = 0) As XElement
        Return Device(HardwareDeviceTypeEnum.VirtualNetwork, reference, parameters:=New XElement("additionalParameters",
            New XElement("tcpListenEnabled", tcpListenPort <> 0), New XElement("tcpListenPort", tcpListenPort),
            New XElement("udpListenEnabled", udpListenPort <> 0), New XElement("udpListenPort", udpListenPort),
            New XElement("tcpConnectEnabled", tcpConnectPort <> 0), New XElement("tcpConnectAddress", "127.0.0.1"),
            New XElement("tcpConnectPort", tcpConnectPort), New XElement("tcpConnectKeepConnected", True),
            New XElement("udpSendEnabled", udpSendPort <> 0), New XElement("udpSendAddress", "127.0.0.1"),
            New XElement("udpSendPort", udpSendPort)))
    End Function

    Public Shared Function Link(device1 As Integer, line1 As Integer, device2 As Integer, line2 As Integer,
                                Optional direction As PatchBayLink.DirectionEnum = PatchBayLink.DirectionEnum.OneWay) As XElement
        Return New XElement("link", New XElement("direction", CInt(direction)),
                            New XElement("device1Reference", device1), New XElement("line1Reference", line1),
                            New XElement("device2Reference", device2), New XElement("line2Reference", line2))
    End Function

#End Region

    ''' <summary>
    ''' Polls until the condition holds; False after the timeout.
    ''' </summary>
    Public Shared Function WaitUntil(condition As Func(Of Boolean), Optional timeout As TimeSpan = Nothing) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Thread.Sleep(20)
        Loop While watch.Elapsed < If(timeout = Nothing, Wait, timeout)
        Return condition()
    End Function

End Class

''' <summary>
''' A client of the service, as a program uses it: a duplex net.tcp channel whose callbacks are kept.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Friend NotInheritable Class TestClient
    Implements IHardwareCallback, IDisposable

    Public ReadOnly Events As New BlockingCollection(Of HardwareEvent)
    Public ReadOnly Terminated As New ManualResetEventSlim(False)
    Public ReadOnly Channel As IHardwareServer
    Public Handle As UInteger
    Public IdKey As String = Guid.NewGuid().ToString()
    Private ReadOnly _Factory As DuplexChannelFactory(Of IHardwareServer)

    Public Sub New(port As Integer, Optional address As IPAddress = Nothing)
        Dim binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue, .SendTimeout = TimeSpan.FromSeconds(10)}
        ' Mono's net.tcp listener can miss a connection that comes as it starts to wait for one, and the
        ' channel then waits for the server's answer for ever: a new connection wakes the listener.
        For attempt As Integer = 1 To 3
            _Factory = New DuplexChannelFactory(Of IHardwareServer)(New InstanceContext(Me), binding,
                New EndpointAddress($"net.tcp://{If(address, IPAddress.Loopback)}:{port}{Hardware.ServerAddressSuffix}"))
            Channel = _Factory.CreateChannel()
            Dim opening As Task = Task.Run(AddressOf DirectCast(Channel, ICommunicationObject).Open)
            If opening.Wait(TestService.Wait) Then Return
            _Factory.Abort()
        Next
        Throw New TimeoutException("The service did not answer the connection.")
    End Sub

    Public Function Register(reference As String, Optional key As String = "REGISTRATION_KEY_PLACEHOLDER") As HardwareReturnCodeEnum
        Return Channel.Register(key, reference, Handle, IdKey)
    End Function

    Public Function SetLine(device As Integer, line As Integer, state As HardwareLineStateEnum, Optional pulseMs As Integer = 0) As HardwareReturnCodeEnum
        Return Channel.SetHardwareLine(Handle, device, line, state, TimeSpan.FromMilliseconds(pulseMs))
    End Function

    Public Function LineState(device As Integer, line As Integer) As HardwareLineStateEnum
        Return Channel.GetLineState(Handle, device, line)
    End Function

    ''' <summary>
    ''' The next event for the line, skipping others; Nothing when none comes in time.
    ''' </summary>
    Public Function NextEvent(device As Integer, line As Integer, Optional isOn As Boolean? = Nothing) As HardwareEvent
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim e As HardwareEvent = Nothing
        While Events.TryTake(e, TestService.Wait - watch.Elapsed)
            If e.ServiceDeviceIndex = device AndAlso e.DeviceLineIndex = line AndAlso (Not isOn.HasValue OrElse e.IsOn = isOn.Value) Then Return e
            If watch.Elapsed >= TestService.Wait Then Exit While
        End While
        Return Nothing
    End Function

    Public Sub HardwareEvents(clientIdKey As String, events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
        If clientIdKey = IdKey Then events.ForEach(AddressOf Me.Events.Add)
    End Sub

    Public Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
        Terminated.Set()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Factory.Abort()
    End Sub

End Class

''' <summary>
''' A peer that talks text to a device over TCP or UDP on loopback and keeps what it receives.
''' </summary>
Friend NotInheritable Class TextPeer
    Implements IDisposable

    Private ReadOnly _Received As New StringBuilder
    Private ReadOnly _Socket As Socket

    Private Sub New(socket As Socket)
        _Socket = socket
        Dim reader As New Thread(Sub()
                                     Dim buffer(4095) As Byte
                                     Try
                                         Do
                                             Dim count As Integer = _Socket.Receive(buffer)
                                             If count = 0 AndAlso _Socket.SocketType = SocketType.Stream Then Exit Do
                                             SyncLock _Received
                                                 _Received.Append(Encoding.ASCII.GetString(buffer, 0, count))
                                             End SyncLock
                                         Loop
                                     Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                                     End Try
                                 End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    ''' <summary>
    ''' Connects to a Virtual Network Device's TCP listener, trying until it is up, and waits for the
    ''' answer to a line-state query: the device then sends its line changes to this peer too.
    ''' </summary>
    Public Shared Function ConnectTo(port As Integer) As TextPeer
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Assert.True(TestService.WaitUntil(Function()
                                              Try
                                                  socket.Connect(IPAddress.Loopback, port)
                                                  Return True
                                              Catch ex As SocketException
                                                  Return False
                                              End Try
                                          End Function))
        Dim peer As New TextPeer(socket)
        peer.Send("hw?" & vbCr)
        Assert.True(peer.WaitFor(vbCr & vbCr))
        Return peer
    End Function

    ''' <summary>
    ''' Takes the first connection of a listener that a device connects to.
    ''' </summary>
    Public Shared Function Accept(listener As TcpListener) As TextPeer
        Dim accepting = listener.AcceptSocketAsync()
        Assert.True(accepting.Wait(TestService.Wait))
        Return New TextPeer(accepting.Result)
    End Function

    ''' <summary>
    ''' Receives datagrams sent to a loopback port.
    ''' </summary>
    Public Shared Function ListenUdp(port As Integer) As TextPeer
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        socket.Bind(New IPEndPoint(IPAddress.Loopback, port))
        Return New TextPeer(socket)
    End Function

    ''' <summary>
    ''' Sends datagrams to a loopback port and receives those that come back from it.
    ''' </summary>
    Public Shared Function ConnectUdp(port As Integer) As TextPeer
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        socket.Connect(IPAddress.Loopback, port)
        Return New TextPeer(socket)
    End Function

    Public ReadOnly Property Received As String
        Get
            SyncLock _Received
                Return _Received.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Waits until text has been received, and forgets what came up to its end.
    ''' </summary>
    Public Function WaitFor(text As String) As Boolean
        If Not TestService.WaitUntil(Function() Received.Contains(text)) Then Return False
        SyncLock _Received
            Dim all As String = _Received.ToString()
            _Received.Remove(0, all.IndexOf(text) + text.Length)
        End SyncLock
        Return True
    End Function

    Public Sub Send(text As String)
        _Socket.Send(Encoding.ASCII.GetBytes(text))
    End Sub

    Public Shared Sub SendUdp(port As Integer, data As Byte())
        Using client As New UdpClient
            client.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, port))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Socket.Close()
    End Sub

End Class

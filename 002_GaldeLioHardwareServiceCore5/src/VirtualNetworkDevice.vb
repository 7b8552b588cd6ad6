Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports Automation.BDaq
Imports System.Threading
Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.ServiceModel
Imports GaldeLio.Common5
Imports System.Timers
Imports System.Net
Imports System.Collections.ObjectModel
Imports System.Threading.Tasks
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Drawing

''' <summary>
''' Emulates a hardware I/O device whose lines are switched and reported as text over the network
''' instead of through physical pins. Open starts optional TCP and UDP listeners on pool threads
''' and, for an outbound TCP link, a one-second timer that keeps reconnecting. Each accepted client,
''' each datagram and the outbound link feed text into ProcessIncoming, which holds the shared Mutex
''' while it parses on, off and query commands built from OnExpression and OffExpression and changes
''' line state. WriteOutputs resolves each line's state, and Write sends one message listing the
''' changed lines to every enabled destination. The mbRunning flag is shared by every receive loop;
''' Close lowers it and closes the sockets so that blocked Accept and ReceiveFrom calls return.
''' </summary>
<DataContract>
<DebuggerDisplay("{Description}")>
Public Class VirtualNetworkDevice
    Inherits DeviceBase
    Implements IDisposable


    Public Const MaxLines As Integer = 100
    ''' <summary>
    ''' Size of the per-client TCP and per-datagram UDP receive buffers. A larger datagram makes
    ''' ReceiveFrom throw, and the listener loop skips that datagram.
    ''' </summary>
    Public Const BufferSize As Integer = 1024
    ''' <summary>
    ''' Cap on the text held from one listening TCP client while no complete request has arrived.
    ''' Reaching the cap discards the pending text.
    ''' </summary>
    Public Const MAX_BUFFER_LENGTH As Integer = 4096
    ''' <summary>
    ''' Command that asks for a report of every line's state. It is matched without regard to case.
    ''' </summary>
    Public Const QUERY_LINE_STATES_COMMAND As String = "HW?"
    ''' <summary>
    ''' Shared run flag. Open sets it and Close clears it, and every accept and receive loop tests
    ''' it to decide whether to keep going.
    ''' </summary>
    Private mbRunning As Boolean

    ''' <summary>
    ''' A listener thread resets its event when it starts, and CloseTcpListener or CloseUdpListener
    ''' sets it. Close waits on these events for up to five seconds each.
    ''' </summary>
    Private mTcpListenEvent As ManualResetEvent
    Private mUdpListenEvent As ManualResetEvent
    Private mTcpConnectionEvent As ManualResetEvent
    Private mUdpConnectionEvent As ManualResetEvent

    ''' <summary>
    ''' Holds the result of the latest OpenTcpConnectClient call. Both the timer tick and Write
    ''' refresh it.
    ''' </summary>
    Private mTcpConnectClientIsConnected As Boolean
    ''' <summary>
    ''' CloseSocket takes this field ByRef and sets it to Nothing, which makes the next
    ''' OpenTcpConnectClient create a fresh socket.
    ''' </summary>
    Private mTcpConnectClient As Socket
    ''' <summary>
    ''' Retries the outbound connection every second while TcpConnectEnabled is set.
    ''' </summary>
    Private mTcpConnectClientTimer As System.Timers.Timer

    Private mUdpSocket As Socket
    Private mTcpSocket As Socket

    ''' <summary>
    ''' Holds the sockets accepted by the TCP listener. WithEvents lets
    ''' mConnectedTcpClients_CollectionChanged shut down and dispose every socket removed from it.
    ''' </summary>
    Private WithEvents mConnectedTcpClients As ObservableCollection(Of Socket)

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' These settings round-trip through GetAdditionalParametersXml and SetAdditionalParametersXml
    ''' as well as through data contract serialization.
    ''' </summary>
    <DataMember> Public Property TcpListenEnabled As Boolean
    <DataMember> Public Property TcpListenPort As Integer = 0
    <DataMember> Public Property UdpListenEnabled As Boolean
    <DataMember> Public Property UdpListenPort As Integer = 0
    <DataMember> Public Property TcpConnectEnabled As Boolean
    <DataMember> Public Property TcpConnectAddress As String = String.Empty
    <DataMember> Public Property TcpConnectPort As Integer = 0
    <DataMember> Public Property TcpConnectKeepConnected As Boolean
    <DataMember> Public Property UdpSendEnabled As Boolean
    <DataMember> Public Property UdpSendAddress As String = String.Empty
    <DataMember> Public Property UdpSendPort As Integer = 0
    <DataMember> Public Property OnExpression As String
    <DataMember> Public Property OffExpression As String

    ''' <summary>
    ''' Must be assigned before any commands arrive. ProcessIncoming waits on it, so only one
    ''' command batch changes lines at a time across all reader threads.
    ''' </summary>
    <IgnoreDataMember> Public Property Mutex As Mutex
    ''' <summary>
    ''' Builds 100 lines. All of them are InputOutput, active-high and available, and they carry
    ''' LineIndex values 1 to 100.
    ''' </summary>
    Public Sub New()
        ___BRDebug.EnterMethod()
        Me.Description = "Virtual Network Device"
        Me.InputLineCount = 50
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 50
        Me.ExtraOutputLineCount = 0
        Me.OnExpression = "HWLINE {0} ON"
        Me.OffExpression = "HWLINE {0} OFF"
        For i As Integer = 1 To Me.InputLineCount
            Dim newLine As New Line
            With newLine
                .LineType = HardwareLineTypeEnum.InputOutput
                .ActiveLow = False
                .Available = True
                With newLine
                    .Color = Color.DarkSlateBlue.ToArgb
                    .Description = "Line " & i
                    .LineIndex = i
                End With
                Lines.Add(newLine)
            End With
        Next
        ' Starts at InputLineCount + 1, so with 50 input and 50 output lines this loop adds
        ' indexes 51 to 100 and no LineIndex repeats.
        For i As Integer = Me.InputLineCount + 1 To Me.InputLineCount + Me.OutputLineCount
            Dim newLine As New Line
            With newLine
                .LineType = HardwareLineTypeEnum.InputOutput
                .ActiveLow = False
                .Available = True
                With newLine
                    .Color = Color.DarkSlateBlue.ToArgb
                    .Description = "Line " & i
                    .LineIndex = i
                End With
                Lines.Add(newLine)
            End With
        Next
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns a copy, so callers can enumerate it while listener threads add or remove clients.
    ''' </summary>
    Public ReadOnly Property ConnectedClients As List(Of Socket)
        Get
            Return mConnectedTcpClients.ToList
        End Get
    End Property
    Public Overrides Function Open() As Boolean
        ___BRDebug.EnterMethod()
        Me.CanFlash = False
        Me.CanPulse = False
        ' A second Open without a Close in between throws instead of starting duplicate listeners.
        If mbRunning Then
            Throw New InvalidOperationException("Device is already open.")
        End If
        ' The events and the client collection are created before mbRunning is raised and before
        ' any listener thread is queued, because those threads use them at once.
        mTcpListenEvent = New ManualResetEvent(True)
        mUdpListenEvent = New ManualResetEvent(True)
        mUdpConnectionEvent = New ManualResetEvent(True)
        mConnectedTcpClients = New ObservableCollection(Of Socket)

        mbRunning = True

        Try
            If Me.TcpListenEnabled Then
                ' Accept and ReceiveFrom block, so each listener runs on its own pool thread and
                ' Open returns immediately.
                ThreadPool.QueueUserWorkItem(AddressOf StartTcpListener)
            End If
            If Me.UdpListenEnabled Then
                ThreadPool.QueueUserWorkItem(AddressOf StartUdpListener)
            End If
            If Me.TcpConnectEnabled Then
                Dim debugMessage As String = "Initialising TCPConnect objects"
                ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                ' No connection is made here. The first attempt happens on the first tick, about
                ' one second after Open.
                mTcpConnectClientTimer = New System.Timers.Timer
                mTcpConnectClientTimer.Interval = 1000
                AddHandler mTcpConnectClientTimer.Elapsed, AddressOf TcpConnectTimerTick

                mTcpConnectClientTimer.Start()
            End If

            Return True
        Catch ex As Exception
            Dim debugMessage As String = "Could not Open device " & Me.Description & " : " & ex.Message
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            ' Rethrows after logging, so the caller still sees the failure.
            Throw
        Finally
            ___BRDebug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Runs on a pool thread every second. A failed attempt simply waits for the next tick.
    ''' </summary>
    Private Sub TcpConnectTimerTick(sender As Object, e As ElapsedEventArgs)
        mTcpConnectClientIsConnected = OpenTcpConnectClient()

    End Sub

    ''' <summary>
    ''' Reports whether the outbound socket is connected, waiting at most about 50 ms for a new
    ''' connection. An existing socket that is still connected and writable returns True without
    ''' reconnecting. A missing socket, or one that fails the check, is replaced and a new connect
    ''' begins.
    ''' </summary>
    Private Function OpenTcpConnectClient() As Boolean
        ___BRDebug.EnterMethod()
        Dim resetConnection As Boolean
        If mTcpConnectClient Is Nothing Then
            Dim debugMessage As String = "Creating socket"
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            mTcpConnectClient = New Socket(SocketType.Stream, ProtocolType.Tcp)
            resetConnection = True
        End If
        Dim connected As Boolean
        If Not resetConnection Then
            ' Poll waits up to 50,000 microseconds (100 * 500), that is 50 ms, for the socket to
            ' become writable, because Connected alone only reflects the last operation.
            If mTcpConnectClient.Connected AndAlso mTcpConnectClient.Poll(100 * 500, SelectMode.SelectWrite) Then

                connected = True
            Else
                resetConnection = True
                CloseSocket(mTcpConnectClient)
                mTcpConnectClient = New Socket(SocketType.Stream, ProtocolType.Tcp)
            End If
        End If
        If resetConnection Then
            Try
                Dim myTimer As New Stopwatch
                ' The connect starts on a background thread while this thread spins on the local
                ' connected flag, which both lambdas capture.
                Dim myThread = New Thread(Sub()
                                              Dim debugMessage As String = "OpenTcpConnectClient: Begin Connecting..."
                                              ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                                              Try
                                                  ' IPAddress.Parse accepts only a literal IP address.
                                                  ' A host name in TcpConnectAddress therefore throws
                                                  ' and is logged below, and the method returns False.
                                                  mTcpConnectClient.BeginConnect(IPAddress.Parse(Me.TcpConnectAddress), Me.TcpConnectPort,
                                                                                 Sub(ar)
                                                                                     ' A refused or unreachable host ends the connect here, unconnected.
                                                                                     Try
                                                                                         mTcpConnectClient.EndConnect(ar)
                                                                                     Catch ex As Exception
                                                                                         ___BRDebug.AppendException(DebugMode.Normal, ex)
                                                                                         Return
                                                                                     End Try
                                                                                     ' Setting the captured flag lets the wait loop below
                                                                                     ' stop early.
                                                                                     connected = True
                                                                                     ' The reader starts when the connect completes, however late.
                                                                                     If mTcpConnectClient.Connected Then Task.Run(AddressOf ReadConnectClientThread)
                                                                                 End Sub, Nothing)
                                              Catch ex As Exception
                                                  ___BRDebug.AppendException(DebugMode.Normal, ex)
                                              End Try
                                          End Sub) With {.IsBackground = True}
                myThread.Start()
                ' Wait for 50ms
                myTimer.Start()
                ' Busy-waits for up to 50 ms. A connect that finishes later still makes this call
                ' return False, but its reader starts anyway and the next check finds the socket
                ' connected.
                While myTimer.ElapsedMilliseconds < 50
                    If connected Then Exit While
                End While

            Catch ex As Exception

            End Try
        End If

        OpenTcpConnectClient = connected
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Stops the retry timer first so that no tick reopens the outbound socket during shutdown. It
    ''' then lowers mbRunning and closes both listeners, which makes their blocked Accept and
    ''' ReceiveFrom calls throw so the loops end.
    ''' </summary>
    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()
        If Me.TcpConnectEnabled Then
            RemoveHandler mTcpConnectClientTimer.Elapsed, AddressOf TcpConnectTimerTick
            mTcpConnectClientTimer.Stop()
        End If
        mbRunning = False
        ' Each close is wrapped separately, so a listener that never started does not stop the
        ' rest of the shutdown.
        Try
            CloseTcpListener()
        Catch ex As Exception

        End Try
        Try
            CloseUdpListener()
        Catch ex As Exception

        End Try
        If mTcpListenEvent IsNot Nothing Then
            mTcpListenEvent.Dispose()
        End If
        If mUdpListenEvent IsNot Nothing Then
            mUdpListenEvent.Dispose()
        End If
        If mTcpConnectionEvent IsNot Nothing Then
            mTcpConnectionEvent.Dispose()
        End If
        If mUdpConnectionEvent IsNot Nothing Then
            mUdpConnectionEvent.Dispose()
        End If
        If mTcpConnectClient IsNot Nothing Then
            mTcpConnectClient.Dispose()
        End If
        If mTcpConnectClientTimer IsNot Nothing Then
            mTcpConnectClientTimer.Dispose()
        End If
        If mUdpSocket IsNot Nothing Then
            mUdpSocket.Dispose()
        End If
        If mTcpSocket IsNot Nothing Then
            mTcpSocket.Dispose()
        End If
        If Not mTcpListenEvent.SafeWaitHandle.IsClosed Then
            mTcpListenEvent.WaitOne(5000)
            mTcpListenEvent.Close()
        End If
        If Not mUdpListenEvent.SafeWaitHandle.IsClosed Then
            mUdpListenEvent.WaitOne(5000)
            mUdpListenEvent.Dispose()
        End If
        mbRunning = False

        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Sends the same bytes to each enabled destination in turn: every listening TCP client, one
    ''' UDP datagram, then the outbound TCP link. Errors are logged per destination and never stop
    ''' the others, so the method returns True whenever it finishes.
    ''' </summary>
    Public Function Write(data() As Byte) As Boolean
        Dim success As Boolean = False
        Dim debugMessage As String
        ' Used only for logging. CR characters are shown as \n so that each message stays on one
        ' debug line.
        Dim outputText As String = Encoding.Default.GetString(data).Replace(vbCr, "\n")
        debugMessage = "Writing: " & outputText
        ___BRDebug.EnterMethod(debugMessage)
        success = False
        If Me.TcpListenEnabled Then
            debugMessage = "TCP Listen Is enabled, starting send to clients"
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            debugMessage = String.Format("There are {0} clients connected", mConnectedTcpClients.Count)
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            ' Failed sockets are gathered here and removed after the loop, because removing items
            ' from mConnectedTcpClients while enumerating it would throw.
            Dim socketList = New List(Of Socket)
            For Each sock In mConnectedTcpClients
                Dim removeFromCollection As Boolean = False
                Try
                    ' A client that has gone away is dropped without a send attempt. Continue For
                    ' still runs the Finally block, which queues the socket for removal.
                    If sock Is Nothing OrElse sock.RemoteEndPoint Is Nothing OrElse Not sock.Connected Then
                        removeFromCollection = True
                        debugMessage = "Client socket is not set or is not connected, removing..."
                        ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                        Continue For
                    End If
                    debugMessage = String.Format("Connected client: {0}", sock.RemoteEndPoint.ToString())
                    ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                    Try
                        sock.Send(data, data.Length, SocketFlags.None)
                        debugMessage = String.Format("Sent '{0}' to {1}", outputText, sock.RemoteEndPoint.ToString())
                        ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                    Catch ex As Exception
                        removeFromCollection = True
                        Dim ipEndPoint As System.Net.IPEndPoint = TryCast(sock.RemoteEndPoint, System.Net.IPEndPoint)
                        Dim clientAddress As String = ""
                        If ipEndPoint IsNot Nothing Then
                            clientAddress = ipEndPoint.Address.ToString
                        End If
                        debugMessage = String.Format("Error sending TCP packet '{0}' to client address <{1}> : {2}", Encoding.Default.GetString(data), clientAddress, ex.Message)
                        ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                    End Try
                Catch ex As Exception
                    debugMessage = String.Format("Error sending VND line state change to a client : {0}", ex.Message)
                    ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                    removeFromCollection = True
                Finally
                    If removeFromCollection Then
                        socketList.Add(sock)
                    End If
                End Try
            Next
            For Each sock In socketList
                ' Each removal raises CollectionChanged, and that handler shuts down and disposes
                ' the socket.
                mConnectedTcpClients.Remove(sock)
            Next
        End If
        If Me.UdpSendEnabled Then
            debugMessage = "UDP Send is enabled, starting send thread..."
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            Try
                ' A fresh UdpClient is used for every write. For UDP, Connect only fixes the
                ' default destination and sends nothing.
                Using udpClient As New UdpClient
                    udpClient.Connect(Me.UdpSendAddress, Me.UdpSendPort)
                    udpClient.Send(data, data.Length)
                End Using

            Catch ex As Exception
                debugMessage = String.Format("Error sending UDP packet '{0}' to client {1} : {2}", Encoding.Default.GetString(data), Me.UdpSendAddress, ex.Message)
                ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            End Try
        End If
        If Me.TcpConnectEnabled Then
            debugMessage = "TCP Connect is enabled, starting connect thread"
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            ' Checks or re-establishes the outbound link before sending, so a dropped connection
            ' is retried on every write as well as on the timer.
            mTcpConnectClientIsConnected = OpenTcpConnectClient()
            If mTcpConnectClientIsConnected Then
                Try
                    mTcpConnectClient.Send(data, 0, data.Length, SocketFlags.None)
                Catch ex As Exception
                    debugMessage = "TCPConnect: error sending: " & ex.Message
                    ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                    ' After a send error the socket is discarded, then one reconnect and one
                    ' resend are tried. A second failure is ignored.
                    CloseSocket(mTcpConnectClient)
                    mTcpConnectClientIsConnected = OpenTcpConnectClient()
                    If mTcpConnectClientIsConnected Then
                        Try
                            mTcpConnectClient.Send(data, 0, data.Length, SocketFlags.None)
                        Catch ex2 As Exception

                        End Try
                    End If

                End Try
                ' Without TcpConnectKeepConnected the link is closed after each write, and the
                ' next write or timer tick reconnects.
                If Not Me.TcpConnectKeepConnected Then
                    CloseSocket(mTcpConnectClient)
                End If
            End If
        End If
        success = True
        ___BRDebug.ExitMethod()
        Return success
    End Function
    ''' <summary>
    ''' Calls Shutdown and then Close, tolerating errors from a socket that is already closed, never
    ''' connected or Nothing. Because the parameter is ByRef, the caller's variable becomes Nothing,
    ''' and owners test for that to know a new socket is needed.
    ''' </summary>
    Private Sub CloseSocket(ByRef sock As Socket)
        ___BRDebug.EnterMethod()
        Try
            sock.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            sock.Close()
        Catch ex As Exception

        End Try
        sock = Nothing
        ___BRDebug.ExitMethod()
    End Sub
    ''' <summary>
    ''' Binds to every IPv4 interface on TcpListenPort with a backlog of 100 and accepts clients
    ''' until Close. Each accepted socket gets its own thread running ReadSocket, and a new socket
    ''' is closed at once when 256 or more clients are already registered. Closing mTcpSocket makes
    ''' Accept throw, which ends the loop through the inner Catch.
    ''' </summary>
    Private Sub StartTcpListener()
        ___BRDebug.EnterMethod()
        Try
            mTcpListenEvent.Reset()
            Dim srvSocket As Socket
            Dim ipAddress As IPAddress = IPAddress.Any
            Dim ipEndPoint As New IPEndPoint(ipAddress, Me.TcpListenPort)
            Dim debugMessage As String = "Creating socket"
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            mTcpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                mTcpSocket.Bind(ipEndPoint)
                mTcpSocket.Listen(100)
                Do
                    ' Accept the next connection request and 
                    ' create a thread to answer it. 
                    srvSocket = mTcpSocket.Accept()
                    If mConnectedTcpClients.Count < 256 Then
                        Dim startConn As New Thread(AddressOf ReadSocket)
                        startConn.Start(srvSocket)
                    Else
                        CloseSocket(srvSocket)
                    End If
                Loop While mbRunning
            Catch ex As Exception
                debugMessage = "TCP listener error: " & ex.Message
                ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            End Try

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        ___BRDebug.ExitMethod()
    End Sub
    ''' <summary>
    ''' Registers the client before reading so that Write broadcasts to it. The read loop then
    ''' blocks on this thread.
    ''' </summary>
    Private Sub ReadSocket(sock As Socket)
        Dim so As New StateObject
        so.workSocket = sock
        mConnectedTcpClients.Add(sock)
        ReadTcpSocketThread(sock)
    End Sub
    ''' <summary>
    ''' Reads one listening client until it disconnects, Receive fails or Close lowers mbRunning,
    ''' and processes complete requests on this thread. Line ends are unified to CR: HWLINE {2} ON
    ''' followed by CRLF becomes LF and then CR, so the text ends in CR and is processed. A read
    ''' without a line end is kept and joined to the next read.
    ''' </summary>
    Private Sub ReadTcpSocketThread(sock As Socket)
        If sock Is Nothing Then Exit Sub
        Dim receivedBytes(BufferSize - 1) As Byte
        Dim bytesRead As Integer
        Dim incomingThread As String = String.Empty
        Do While mbRunning
            Try
                bytesRead = sock.Receive(receivedBytes)
            Catch ex As Exception
                Exit Do
            End Try
            If bytesRead = 0 Then
                Exit Do
            End If
            Dim incoming As String = Encoding.ASCII.GetString(receivedBytes, 0, bytesRead)
            Dim ipEndPoint As IPEndPoint = TryCast(sock.RemoteEndPoint, IPEndPoint)
            Dim debugMessage As String = String.Format("VND:TCP:{0}:{1} sent '{2}'", ipEndPoint.Address.ToString, ipEndPoint.Port, incoming)
            ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            incoming = Replace(incoming, vbCrLf, vbLf)
            incoming = Replace(incoming, vbLf, vbCr)
            incomingThread &= incoming
            ' The length test comes first, so pending text is dropped once it reaches 4096
            ' characters, even if it ends in CR.
            If incomingThread.Length >= MAX_BUFFER_LENGTH Then
                incomingThread = String.Empty
            ElseIf incomingThread.EndsWith(vbCr) Then
                Dim requestInfo As New ClientRequestInfo(incomingThread, sock)
                debugMessage = String.Format("VND:TCP: Will process '{0}' from {1}:{2}", incoming.Replace(vbCr, ""), ipEndPoint.Address.ToString, ipEndPoint.Port)
                ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
                ProcessIncoming(requestInfo)
                incomingThread = String.Empty
            End If
            Array.Clear(receivedBytes, 0, receivedBytes.Length)
        Loop
        ' The socket stays in mConnectedTcpClients after this. The next Write finds it disposed or
        ' disconnected and removes it.
        sock.Close()
        sock = Nothing
    End Sub

    ''' <summary>
    ''' Decodes only the first Size bytes and unifies line ends to CR, as the TCP path does. The
    ''' text is then processed on another thread with Socket set to Nothing and UdpSender set, so
    ''' any query reply goes out through mUdpSocket.SendTo. A datagram is processed even without a
    ''' trailing CR.
    ''' </summary>
    Private Sub ReadUdpBuffer(ByVal params As ThreadBuffer)
        Dim incoming As String = Encoding.ASCII.GetString(params.Buffer.Take(params.Size).ToArray, 0, params.Size)
        incoming = Replace(incoming, vbCrLf, vbLf)
        incoming = Replace(incoming, vbLf, vbCr)
        Dim myThread As New Thread(AddressOf ProcessIncoming)
        myThread.Start(New ClientRequestInfo(incoming, Nothing) With {.UdpSender = params.Sender})
    End Sub
    ''' <summary>
    ''' Empties both the text and the byte buffer of a state object. A state of Nothing is ignored.
    ''' </summary>
    Private Sub ClearStateBuffer(ByRef state As StateObject)
        If state Is Nothing Then Exit Sub
        state.sb.Clear()
        Array.Clear(state.buffer, 0, StateObject.BufferSize)
    End Sub

    ''' <summary>
    ''' Binds a UDP socket on UdpListenPort across all IPv4 interfaces and hands each datagram to a
    ''' new thread. A failed receive is skipped with Continue Do, which still tests mbRunning, so
    ''' the loop ends once Close has closed the socket.
    ''' </summary>
    Private Sub StartUdpListener()
        ___BRDebug.EnterMethod()
        Try
            mUdpListenEvent.Reset()
            Dim ipAddress As IPAddress = IPAddress.Any
            Dim ipEndPoint As New IPEndPoint(ipAddress, Me.UdpListenPort)
            mUdpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                mUdpSocket.Bind(ipEndPoint)
                Do
                    Dim bytesReceived As Integer = 0
                    ' A fresh buffer is allocated for each datagram, because the worker thread
                    ' keeps a reference to it.
                    Dim receivedBytes(BufferSize - 1) As Byte ' Data buffer for incoming data.  
                    ' ReceiveFrom replaces this placeholder with the actual sender's endpoint.
                    Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                    Try
                        bytesReceived = mUdpSocket.ReceiveFrom(receivedBytes, sender)
                    Catch ex As Exception
                        Continue Do
                    End Try

                    Dim myThread As New Thread(AddressOf ReadUdpBuffer)
                    myThread.Start(New ThreadBuffer(receivedBytes, bytesReceived) With {.Sender = sender})

                Loop While mbRunning
            Catch ex As Exception
                Dim debugMessage As String = "Error starting UDP listener: " & ex.Message
                ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
            End Try
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Shuts down every listening client and then the listening socket, ignoring errors on each,
    ''' and finally sets the event that Close waits on. The closed clients stay in the collection,
    ''' and their read threads end when Receive fails.
    ''' </summary>
    Private Sub CloseTcpListener()
        ___BRDebug.EnterMethod()
        For Each client In mConnectedTcpClients
            Try
                client.Shutdown(SocketShutdown.Both)
            Catch ex As Exception

            End Try
            Try
                client.Close()
            Catch ex As Exception

            End Try
        Next
        Try
            mTcpSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            mTcpSocket.Close()
        Catch ex As Exception

        End Try
        mTcpSocket = Nothing
        Try
            mTcpListenEvent.Set()
        Catch ex As Exception

        End Try
        ___BRDebug.ExitMethod()
    End Sub


    ''' <summary>
    ''' Shuts down and closes the UDP socket, ignoring errors, so that a blocked ReceiveFrom
    ''' returns. It then sets the event that Close waits on.
    ''' </summary>
    Private Sub CloseUdpListener()
        ___BRDebug.EnterMethod()
        Try
            mUdpSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            mUdpSocket.Close()
        Catch ex As Exception

        End Try
        mUdpSocket = Nothing
        Try
            mUdpListenEvent.Set()
        Catch ex As Exception

        End Try
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Holds one batch of received text plus where to send a reply. Socket is set for TCP clients
    ''' and the outbound link; for datagrams Socket is Nothing and UdpSender is set.
    ''' </summary>
    Public Class ClientRequestInfo
        Public Property Data As String
        Public Property Socket As Socket
        Public Property UdpSender As EndPoint
        Public Sub New(ByRef theData As String, ByRef theSocket As Socket)
            Me.Data = theData
            Me.Socket = theSocket
        End Sub
    End Class

    ''' <summary>
    ''' Carries a datagram to its worker thread. Size is the number of valid bytes in Buffer.
    ''' </summary>
    Private Class ThreadBuffer
        Public Buffer() As Byte
        Public Size As Integer
        Public Sender As EndPoint
        Public Sub New(buf() As Byte, length As Integer)
            Buffer = buf
            Size = length
        End Sub
    End Class

    Private Class StateObject
        Public Const BufferSize As Integer = 2048
        Public workSocket As Socket = Nothing
        Public buffer(BufferSize - 1) As Byte
        Public sb As New StringBuilder
    End Class

    Private Sub ProcessIncoming(param As ClientRequestInfo)
        ___BRDebug.EnterMethod(param?.Data)
        Try
            Me.Mutex.WaitOne()
            Dim commands() As String = Split(param.Data, vbCr)
            Dim queryLineStates As Boolean = False
            ' Empty pieces left by consecutive CRs are skipped, and NUL characters are removed
            ' from each command.
            For Each command As String In (From str In commands Where Not String.IsNullOrWhiteSpace(str) Select str.Replace(vbNullChar, ""))
                Dim lineNumber As Integer = -1
                ' HW? may appear anywhere in a batch. The reply is sent once, after every command
                ' in the batch is applied, so it shows their effect.
                If String.Compare(command, QUERY_LINE_STATES_COMMAND, True) = 0 Then
                    queryLineStates = True
                End If
                Dim match As Match
                Dim stateToChange As Boolean
                ' The match is not anchored, so the template may appear inside longer text.
                match = Regex.Match(command, Me.OnExpression.Replace("{0}", "{\d+}"))
                If match.Success Then
                    stateToChange = True
                Else
                    match = Regex.Match(command, Me.OffExpression.Replace("{0}", "{\d+}"))
                    If match.Success Then
                        stateToChange = False
                    End If
                End If
                If match.Success Then
                    match = Regex.Match(match.Value, "{\d+}")
                    If match.Success Then
                        ' Val turns 12 into 12. lineNumber stays -1 when neither template matched.
                        lineNumber = Val(match.Value.Replace("{", "").Replace("}", ""))
                    End If
                End If
                ' Only positive indexes are looked up. An index with no matching line is logged
                ' and ignored.
                If lineNumber > 0 Then
                    Dim theLine = (Lines.Where(Function(l) l.LineIndex = lineNumber)).FirstOrDefault
                    If theLine IsNot Nothing Then
                        theLine.Tag = param.Socket
                        ' An on command sets the state to Set and an off command sets it to Clear.
                        ' WriteOutputs later reports the change to every destination.
                        ChangeLineState(theLine, stateToChange, If(stateToChange, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
                    Else
                        Dim debugmessage As String
                        debugmessage = "Line number " & lineNumber & " does not exist"
                        ___BRDebug.Append(debugmessage, DebugMode.Normal, DebugIndent.None)
                    End If
                End If
            Next
            If queryLineStates Then
                SendQueryLineStatesReply(param)
            End If
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        Finally
            ___BRDebug.ExitMethod()
            ' Released in Finally, so a failing command does not leave the mutex held and block
            ' every other reader thread.
            Me.Mutex.ReleaseMutex()
        End Try
    End Sub

    Private Sub SendQueryLineStatesReply(param As ClientRequestInfo)
        ___BRDebug.EnterMethod()
        Dim uDPReply As String = ""
        For Each l In Me.Lines
            If l.IsOn Then
                uDPReply &= Me.OnExpression.Replace("{0}", "{" & l.LineIndex & "}") & vbCr
            Else
                uDPReply &= Me.OffExpression.Replace("{0}", "{" & l.LineIndex & "}") & vbCr
            End If
        Next
        uDPReply &= vbCr
        Try
            Dim toByte() As Byte = Encoding.Default.GetBytes(uDPReply)
            If param.Socket Is Nothing Then
                mUdpSocket.SendTo(toByte, param.UdpSender)
            Else
                param.Socket.Send(toByte, toByte.Length, SocketFlags.None)
            End If
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    Private Function CreateOutputText(Optional ByVal Terminator As String = "") As String
        Dim resultString As String = String.Empty
        For Each l In Me.Lines
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                If l.IsOn Then
                    resultString &= Me.OnExpression.Replace("{0}", "{" & l.LineIndex & "}") & Terminator
                Else
                    resultString &= Me.OffExpression.Replace("{0}", "{" & l.LineIndex & "}") & Terminator
                End If
            End If
        Next
        If Not String.IsNullOrWhiteSpace(resultString) Then resultString &= Terminator
        Return resultString
    End Function

    ''' <summary>
    ''' Uses the same change test as CreateOutputText, so the events and the network report cover
    ''' the same lines until the snapshot is reset.
    ''' </summary>
    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim result As New List(Of HardwareEvent)

        For Each l In Me.Lines
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                result.Add(New HardwareEvent(Me, l, Me.ServerInfo))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads the outbound socket until it yields zero bytes or mbRunning drops, collecting text
    ''' until it ends in CR and then processing it with this socket as the reply target. Line ends
    ''' are not converted here, so LF-only text waits for a CR or is discarded past 5000 characters.
    ''' Receive errors are retried after 100 ms instead of ending the loop.
    ''' </summary>
    Private Sub ReadConnectClientThread()
        Dim receivedBytes(2048) As Byte
        Dim incomingStringBuilder As String = ""
        Do While mbRunning
            Try
                Array.Clear(receivedBytes, 0, receivedBytes.Length)
                Dim bytesRead As Integer = mTcpConnectClient.Receive(receivedBytes, receivedBytes.Length, SocketFlags.None)
                If bytesRead = 0 Then
                    ' Zero bytes read means the socket is disconnected. 
                    Exit Do
                End If

                ' The whole buffer is decoded. Clearing it before each Receive leaves the unused
                ' tail as NUL characters, which are stripped here.
                incomingStringBuilder &= Encoding.Default.GetString(receivedBytes).Replace(vbNullChar, "")
                If incomingStringBuilder.EndsWith(vbCr) Then
                    Dim requestInfo As New ClientRequestInfo(incomingStringBuilder, mTcpConnectClient)
                    ProcessIncoming(requestInfo)
                    incomingStringBuilder = ""
                ElseIf incomingStringBuilder.Length > 5000 Then
                    incomingStringBuilder = ""
                End If
            Catch ex As Exception
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Inputs arrive asynchronously through ProcessIncoming, so this method does no polling.
    ''' </summary>
    Public Overrides Sub ReadInputs()
    End Sub
    ''' <summary>
    ''' Resolves each line whose state is not Invalid to its current on value and applies it with
    ''' ChangeLineState. It then sends one report of all changed lines through Write.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        For Each l In Me.Lines.Where(Function(line) line.State <> HardwareLineStateEnum.Invalid)
            Dim [on] As Boolean = False
            Dim state As HardwareLineStateEnum
            Select Case l.State
                Case HardwareLineStateEnum.Clear
                    [on] = False
                    state = HardwareLineStateEnum.Clear
                Case HardwareLineStateEnum.Flash
                    ' Flashing lines follow the device-wide FlashingNowOn, so they all toggle
                    ' together.
                    [on] = Me.FlashingNowOn
                    state = HardwareLineStateEnum.Flash
                Case HardwareLineStateEnum.Pulse
                    Dim currentTicks As Long = DateTime.Now.Ticks
                    ' Once PulseEnd has been reached or passed, the pulse is reset and the line
                    ' turns off and becomes Clear. A PulseEnd of MinValue always takes this
                    ' branch.
                    If l.PulseEnd.Ticks - currentTicks <= 0 Then
                        l.PulseDuration = TimeSpan.Zero
                        l.PulseEnd = DateTime.MinValue
                        state = HardwareLineStateEnum.Clear
                        [on] = False
                    Else
                        [on] = True
                        state = HardwareLineStateEnum.Pulse
                    End If
                Case HardwareLineStateEnum.Set
                    [on] = True
                    state = HardwareLineStateEnum.Set
            End Select
            ' Called for every valid line. ChangeLineState changes nothing when neither value
            ' differs.
            ChangeLineState(l, [on], state)
        Next
        Dim outputText As String = Me.CreateOutputText(vbCr)
        If Not String.IsNullOrWhiteSpace(outputText) Then
            Me.Write(Encoding.Default.GetBytes(outputText))
        End If
    End Sub
    ''' <summary>
    ''' Takes the snapshot that CreateOutputText and GetEvents compare against, so each change is
    ''' reported only until the next reset.
    ''' </summary>
    Protected Friend Overrides Sub ResetInputLineStates()
        For Each l In Lines
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub
    ''' <summary>
    ''' Takes the same snapshot as ResetInputLineStates, because every line here is both an input
    ''' and an output.
    ''' </summary>
    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each l In Lines
            l.WasOn = l.IsOn
            l.PreviousState = l.State
        Next
    End Sub

    ''' <summary>
    ''' Updates a line only when its on value or its state differs from the new one. The current
    ''' values are first copied into WasOn and PreviousState so that CreateOutputText and GetEvents
    ''' see the change. Returns True only if something changed. Tag is cleared before returning.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        Dim success As Boolean = False
        If theLine IsNot Nothing Then
            With theLine
                If nowIsOn <> .IsOn Or newState <> .State Then
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    success = True
                End If
            End With
        End If
        theLine.Tag = Nothing
        Return success
    End Function

    ''' <summary>
    ''' Element names must match the ones read by SetAdditionalParametersXml. The expressions are
    ''' wrapped in CDATA so their characters are kept as written.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim result As New XElement("additionalParameters")
        result.Add(New XElement("tcpListenEnabled", Me.TcpListenEnabled))
        result.Add(New XElement("tcpListenPort", Me.TcpListenPort))
        result.Add(New XElement("udpListenEnabled", Me.UdpListenEnabled))
        result.Add(New XElement("udpListenPort", Me.UdpListenPort))
        result.Add(New XElement("tcpConnectEnabled", Me.TcpConnectEnabled))
        result.Add(New XElement("tcpConnectAddress", Me.TcpConnectAddress))
        result.Add(New XElement("tcpConnectPort", Me.TcpConnectPort))
        result.Add(New XElement("tcpConnectKeepConnected", Me.TcpConnectKeepConnected))
        result.Add(New XElement("udpSendEnabled", Me.UdpSendEnabled))
        result.Add(New XElement("udpSendAddress", Me.UdpSendAddress))
        result.Add(New XElement("udpSendPort", Me.UdpSendPort))
        result.Add(New XElement("lineOnExpression", New XCData(Me.OnExpression)))
        result.Add(New XElement("lineOffExpression", New XCData(Me.OffExpression)))
        Return result

    End Function

    ''' <summary>
    ''' Reads each setting in its own Try. A missing element makes .Value throw on Nothing, so that
    ''' one property keeps its old value while the rest are still read. Port text goes through Val,
    ''' so text with no leading digits becomes 0, then through ModGeneral.ToRange with bounds 0 and
    ''' UShort.MaxValue. Returns True whenever node is not Nothing.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Dim success As Boolean
        If node Is Nothing Then Return False
        With node
            If node Is Nothing Then
                success = False
            Else
                ___BRDebug.EnterMethod()
                Try
                    ' Convert.ToBoolean accepts true or false in any letter case. Any other text
                    ' throws and leaves the previous value in place.
                    Me.TcpListenEnabled = Convert.ToBoolean(.Descendants("tcpListenEnabled").ElementAtOrDefault(0).Value)
                Catch ex As Exception

                End Try
                Try
                    Me.TcpListenPort = ModGeneral.ToRange(Val(.Descendants("tcpListenPort").ElementAtOrDefault(0).Value), 0, UShort.MaxValue)
                Catch ex As Exception

                End Try
                Try
                    Me.UdpListenEnabled = Convert.ToBoolean(.Descendants("udpListenEnabled").ElementAtOrDefault(0).Value)
                Catch ex As Exception

                End Try
                Try
                    Me.UdpListenPort = ModGeneral.ToRange(Val(.Descendants("udpListenPort").ElementAtOrDefault(0).Value), 0, UShort.MaxValue)
                Catch ex As Exception

                End Try
                Try
                    Me.TcpConnectEnabled = Convert.ToBoolean(.Descendants("tcpConnectEnabled").ElementAtOrDefault(0).Value)
                Catch ex As Exception

                End Try
                Try
                    Me.TcpConnectAddress = If(.Descendants("tcpConnectAddress").ElementAtOrDefault(0).Value, "")
                Catch ex As Exception

                End Try
                Try
                    Me.TcpConnectPort = ModGeneral.ToRange(Val(If(.Descendants("tcpConnectPort").ElementAtOrDefault(0).Value, "")), 0, UShort.MaxValue)
                Catch ex As Exception

                End Try
                Try
                    Me.TcpConnectKeepConnected = Convert.ToBoolean(If(.Descendants("tcpConnectKeepConnected").ElementAtOrDefault(0).Value, ""))
                Catch ex As Exception

                End Try

                Try
                    Me.UdpSendEnabled = Convert.ToBoolean(If(.Descendants("udpSendEnabled").ElementAtOrDefault(0).Value, ""))
                Catch ex As Exception

                End Try
                Try
                    Me.UdpSendAddress = If(.Descendants("udpSendAddress").ElementAtOrDefault(0).Value, "")
                Catch ex As Exception

                End Try
                Try
                    Me.UdpSendPort = ModGeneral.ToRange(Val(If(.Descendants("udpSendPort").ElementAtOrDefault(0).Value, "")), 0, UShort.MaxValue)
                Catch ex As Exception

                End Try
                Try
                    Me.OnExpression = If(.Descendants("lineOnExpression").ElementAtOrDefault(0).Value, "")
                Catch ex As Exception

                End Try
                Try
                    Me.OffExpression = If(.Descendants("lineOffExpression").ElementAtOrDefault(0).Value, "")
                Catch ex As Exception

                End Try

                success = True

                ___BRDebug.ExitMethod()
            End If
        End With
        Return success
    End Function

    ''' <summary>
    ''' Runs on every add and remove. Removed sockets are shut down and disposed here, so code that
    ''' removes a client must not use that socket afterwards.
    ''' </summary>
    Private Sub mConnectedTcpClients_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles mConnectedTcpClients.CollectionChanged
        ___BRDebug.EnterMethod()
        Dim debugMessage As String = String.Format("There are {0} clients connected", mConnectedTcpClients.Count)
        ___BRDebug.Append(debugMessage, DebugMode.Normal, DebugIndent.None)
        If e.OldItems IsNot Nothing Then
            For Each s As Socket In e.OldItems
                If s IsNot Nothing Then
                    Try
                        s.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception

                    End Try
                    Try
                        s.Dispose()
                    Catch ex As Exception

                    End Try
                    s = Nothing
                End If
            Next
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property
    ''' <summary>
    ''' Close runs only on the first call with disposing set to True. Later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Close()
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class

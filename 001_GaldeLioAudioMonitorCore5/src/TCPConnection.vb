' Keeps one TCP connection to a host and port, reads its bytes asynchronously, and splits the
' ASCII text into messages on a settable terminator, raising events at each stage.
' StartConnectionAsync drives control: it calls DoConnectAsync to open the socket and then
' DoNetworkLoopAsync to read. It repeats that pair until its cancellation token is cancelled. Each
' chunk read goes out through RawBytesRecieved and RawNetworkMessage, then into
' AddToNetworkBuffer, which gathers text in _NetworkBuffer and raises MessageReceived for each
' complete message. StopConnection cancels the shared token source and calls CloseNetConnection,
' which disposes the client and sets Status to Disconnected. SendMessage and SendMessageAsync
' append the terminator and refuse to send until Status reaches Connected.
Imports System.Net
Imports System.ComponentModel
Imports GaldeLio.Common5.Metrics
Imports System.Runtime.CompilerServices
Imports System.Net.Sockets
Imports Prism.Mvvm
Imports System.Threading
Imports System.IO
Imports GaldeLio.Common5


''' <summary>
''' Connects (asyncronously, bytewise) to a TCP socket and sends/receives data to it
''' Useful for Connecting to Telnet-controlled equipment, the Burli, etc.
''' </summary>
Public Class TCPConnection
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Records StartConnectionAsync, with its address and port, and StopConnection, with the
    ''' current status, as named events.
    ''' </summary>
    Protected ReadOnly _MetricsWatcher As ObjectWatcher = New ObjectWatcher(Me)

#Region "Events"

    ''' <summary>
    ''' Carries one text payload for RawNetworkMessage, MessageReceived and MessageSent; the
    ''' debugger shows the text itself rather than the type name.
    ''' </summary>
    <DebuggerDisplay("{MessageText}")>
    Public NotInheritable Class MessageEventArgs
        Inherits EventArgs
        Public Sub New(messageText As String)
            Me.MessageText = messageText
        End Sub

        Public MessageText As String
    End Class

    Public Class BytesReceivedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Holds only the bytes actually read from one ReadAsync call, copied out of the larger
        ''' receive buffer.
        ''' </summary>
        Public Bytes() As Byte
    End Class

#End Region

#Region "Properties-I/O"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every property setter in this class calls this only when the stored value really changes, so
    ''' bindings are not refreshed for repeated identical values.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region


#Region "Properties-Network"

    ''' <summary>
    ''' Connecting is raised on every pass of the connect loop in DoConnectAsync, and Connected once
    ''' ConnectAsync completes; every lifecycle event here is raised with Nothing as its EventArgs.
    ''' </summary>
    Public Event Connecting As ConnectingEventHandler
    Public Delegate Sub ConnectingEventHandler(sender As TCPConnection, e As EventArgs)

    Public Event Connected As ConnectedEventHandler
    Public Delegate Sub ConnectedEventHandler(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' A protocol message has arrived from the server
    ''' </summary>
    Public Event ServerInformationRecieved As ServerInformationRecievedEventHandler
    ''' <summary>
    ''' Raised after ServerInformation has been set from a message whose first word is +CONNECTED;
    ''' the same message is still raised through MessageReceived afterwards.
    ''' </summary>
    Public Delegate Sub ServerInformationRecievedEventHandler(sender As TCPConnection, e As EventArgs)

    Public Event Disconnecting As DisconnectingEventHandler
    Public Delegate Sub DisconnectingEventHandler(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' We are now disconnected
    ''' </summary>
    Public Event Disconnected As DisconnectedEventHandler
    ''' <summary>
    ''' Raised only from CloseNetConnection, and only when Status was Connected before closing, so a
    ''' failed connect attempt closes without raising it.
    ''' </summary>
    Public Delegate Sub DisconnectedEventHandler(sender As TCPConnection, e As EventArgs)

    Public Event RawNetworkMessage As RawNetworkMessageEventHandler
    ''' <summary>
    ''' Raised once per chunk read, decoded as ASCII and before any splitting, so one protocol
    ''' message can span several events or one event can hold several messages.
    ''' </summary>
    Public Delegate Sub RawNetworkMessageEventHandler(sender As Object, e As MessageEventArgs)

    ''' <summary>
    ''' Raw bytes have arrived on the socket, before any parsing
    ''' </summary>
    Public Event RawBytesRecieved As RawBytesRecievedEventHandler
    Public Delegate Sub RawBytesRecievedEventHandler(sender As TCPConnection, e As BytesReceivedEventArgs)

    Public Event MessageReceived As MessageReceivedEventHandler
    ''' <summary>
    ''' Raised once per complete message with the terminator removed; when the terminator is empty,
    ''' it is raised once for whatever the buffer holds.
    ''' </summary>
    Public Delegate Sub MessageReceivedEventHandler(sender As Object, e As MessageEventArgs)

    Public Event MessageSent As MessageSentEventHandler
    ''' <summary>
    ''' Carries the caller's text without the terminator and is raised only after the write and
    ''' flush both succeed.
    ''' </summary>
    Public Delegate Sub MessageSentEventHandler(sender As Object, e As MessageEventArgs)

#Region "Fields-Internal"

    ''' <summary>
    ''' Holds the text after the first space of a +CONNECTED message; CloseNetConnection resets it
    ''' to an empty string.
    ''' </summary>
    Private _ServerInformation As String

    ''' <summary>
    ''' These remember the last requested address and port, so StartConnectionAsync can tell a
    ''' repeat request for the same endpoint from a new one.
    ''' </summary>
    Private _RemoteComputerAddress As String = ""
    Private _RemoteComputerPort As Integer
    ''' <summary>
    ''' A single null character ends each message in both directions: AddToNetworkBuffer splits on
    ''' it and the send methods append it.
    ''' </summary>
    Private Const DEFAULT_MESSAGETERMINATOR As String = vbNullChar
    Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR
    ''' <summary>
    ''' When the buffer starts with one of these prefixes, the end of that message becomes the
    ''' matching closing XML tag followed by the terminator, instead of the terminator alone.
    ''' </summary>
    Private ReadOnly _SpecialHandlingXMLPrefixes As New List(Of String)
    ''' <summary>
    ''' When True, every LF is removed from the whole buffer before splitting, while CR characters
    ''' are kept.
    ''' </summary>
    Private _StripLineFeeds As Boolean = True

    Private _DebugMode As DebugMode = DebugMode.Off

#End Region


#End Region

#Region "Properties"


    ''' <summary>
    ''' Because of the Nothing check, a first assignment always stores and notifies, even when the
    ''' new value is also Nothing.
    ''' </summary>
    Public Property ServerInformation As String
        Get
            Return _ServerInformation
        End Get
        Protected Set(value As String)
            If _ServerInformation Is Nothing OrElse Not _ServerInformation.Equals(value) Then
                _ServerInformation = value
                NotifyPropertyChanged("ServerInformation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when there is no client, when CheckSocketConnected finds no
    ''' established entry, or when the remote endpoint cannot be read; each read queries the system
    ''' TCP connection table again.
    ''' </summary>
    Public ReadOnly Property ServerName As String
        Get

            If _TcpClient Is Nothing Then Return ""
            Dim socket = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return CType(socket.RemoteEndPoint, IPEndPoint).Address.ToString
                Catch ex As Exception
                    Return ""
                End Try
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns 0 instead of a port in the same three cases that make ServerName empty.
    ''' </summary>
    Public ReadOnly Property ServerRemotePort As Integer
        Get
            If _TcpClient Is Nothing Then Return 0
            Dim socket = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return CType(socket.RemoteEndPoint, IPEndPoint).Port
                Catch ex As Exception
                    Return 0
                End Try
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing in the same three cases that make ServerName empty.
    ''' </summary>
    Public ReadOnly Property ServerIpAddress As System.Net.IPAddress
        Get
            If _TcpClient Is Nothing Then Return Nothing
            Dim socket = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return CType(socket.RemoteEndPoint, IPEndPoint).Address
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' A new value applies from the next pass of AddToNetworkBuffer, including text already
    ''' buffered, and to the next send; setting it to Nothing or an empty string turns every arrival
    ''' into one whole message.
    ''' </summary>
    Public Property MessageTerminator As String
        Get
            Return _MessageTerminator
        End Get
        Set(value As String)
            If _MessageTerminator Is Nothing OrElse Not _MessageTerminator.Equals(value) Then
                _MessageTerminator = value
                NotifyPropertyChanged("MessageTerminator")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so callers add prefixes to it directly;
    ''' AddToNetworkBuffer rereads it for every message it extracts.
    ''' </summary>
    Public ReadOnly Property SpecialHandlingXMLPrefixes As List(Of String)
        Get
            Return _SpecialHandlingXMLPrefixes
        End Get
    End Property

    Public Property StripLineFeeds As Boolean
        Get
            Return _StripLineFeeds
        End Get
        Set(value As Boolean)
            If Not _StripLineFeeds.Equals(value) Then
                _StripLineFeeds = value
                NotifyPropertyChanged("StripLineFeeds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, this setter raises no PropertyChanged.
    ''' </summary>
    Public Property DebugMode As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(value As DebugMode)
            _DebugMode = value
        End Set
    End Property

#End Region

#Region "Methods-Internal"
    ''' <summary>
    ''' Appends one decoded chunk, then extracts as many complete messages as the buffer holds and
    ''' leaves any partial tail for the next chunk. For example, with the null terminator, buffer
    ''' "A\0B" raises "A" and keeps "B" until a later chunk brings its "\0".
    ''' </summary>
    Private Sub AddToNetworkBuffer(newMessage As String)


        ' CR and LF are shown as \r and \n so one chunk stays on a single debug line.
        Dim debugMessage = "TCPConnection:DataArrival: " & newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n")
        ___BRDebug.Append(debugMessage, DebugMode)

        _NetworkBuffer &= newMessage

        If StripLineFeeds Then
            _NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
        End If

        ' The loop stops when the buffer is empty, when no terminator is found yet, or when a
        ' special-handling start tag is still incomplete.
        While _NetworkBuffer <> ""
            ' The terminator is recomputed on each pass, so a closing XML tag only ever applies to
            ' the message at the head of the buffer.
            Dim _messageTerm As String = _MessageTerminator
            Dim addedClosingMessageTerminator = False


            ' go through all our allowed special handling prefixes and 
            ' if any match return the allowed special handling prefix for that one
            If (SpecialHandlingXMLPrefixes.Count > 0) Then

                ' The first matching prefix wins because of the Exit For below, so the order of
                ' the list matters when prefixes overlap.
                For Each prefix In SpecialHandlingXMLPrefixes
                    ' If we see one of our special handling allowed prefixes, then
                    ' we need to close the section with a closing XML tag and set the MessageTerminator
                    If _NetworkBuffer.StartsWith(prefix) Then
                        Dim position As Integer = 0
                        ' Only when ParseLine leaves position above zero is a start tag looked for
                        ' in the text after that point; otherwise the plain terminator is kept for
                        ' this message.
                        ModGeneral.ParseLine(_NetworkBuffer, 0, ",", position, True, True)
                        'we have a parsestring, so look for a space or an arrow sign after the first character
                        'if we have a space, make sure it comes before any arrow sign
                        If position > 0 Then
                            ' Mid is 1-based, so position + 1 is the character just after
                            ' position.
                            Dim parseString = Mid(_NetworkBuffer, position + 1).Trim()
                            If parseString > "" Then
                                ' InStr is also 1-based and returns 0 when the character is
                                ' absent.
                                Dim spacePos = InStr(parseString, " ")
                                Dim arrowPos = InStr(parseString, ">")

                                Dim testpos = arrowPos
                                ' A space ends the element name only when it comes before the
                                ' first ">". For "<item id=1>x", spacePos is 6, arrowPos is 11 and
                                ' testpos is 6; for "<item>x", spacePos is 0 and testpos is 6. A
                                ' space with no ">" leaves testpos at 0, which waits for more
                                ' data.
                                If (spacePos > 0 And spacePos < arrowPos) Then

                                    testpos = spacePos
                                End If

                                ' The start tag has not fully arrived yet; wait for more data.
                                If testpos = 0 Then Exit While

                                ' This skips the opening character and stops before the space or
                                ' ">": Mid("<item id=1>", 2, 6 - 2) gives "item".
                                Dim element = Mid(parseString, 2, testpos - 2)

                                'now, we closingMessageTerminator should have the value </element>, let's set it up
                                _messageTerm = "</" & element & ">" & _MessageTerminator
                                ' With the default terminator this makes _messageTerm "</item>"
                                ' followed by the null character.
                                addedClosingMessageTerminator = True
                            End If
                        End If

                        Exit For
                    End If
                Next
            End If

            Dim foundMessage As String = ""

            ' In this branch no +CONNECTED check and no "-" filter are applied; the whole buffer
            ' goes out as one message.
            If String.IsNullOrEmpty(_messageTerm) Then
                ' If the message terminator has been set to nothing (and we have a work around)
                ' then we just return whatever is in the network buffer, the server is not 
                ' sending us discrete messagaes
                foundMessage = _NetworkBuffer
                _NetworkBuffer = ""

                RaiseEvent MessageReceived(Me, New MessageEventArgs(foundMessage))
                Exit While

            Else
                'go through the network buffer, looking for the message terminator
                Dim positionOfMessageEnd = _NetworkBuffer.IndexOf(_messageTerm, StringComparison.OrdinalIgnoreCase)

                If positionOfMessageEnd >= 0 Then
                    'found a result
                    'Take that as a single message, then remove the message from the network buffer
                    If addedClosingMessageTerminator Then
                        ' Keeps the closing tag but drops the plain terminator. For
                        ' "<item>x</item>\0rest" with a term of "</item>\0" (8 characters) found
                        ' at 7, the length is 7 + 8 - 1 = 14, giving "<item>x</item>", and the
                        ' buffer becomes "rest".
                        foundMessage = _NetworkBuffer.Substring(0, positionOfMessageEnd + _messageTerm.Length - _MessageTerminator.Length)
                    Else
                        foundMessage = _NetworkBuffer.Substring(0, positionOfMessageEnd)
                    End If

                    ' Removes the message together with its full terminator, closing tag included.
                    _NetworkBuffer = _NetworkBuffer.Substring(positionOfMessageEnd + _messageTerm.Length)

                    ' The first word runs up to the first space, or over the whole message when
                    ' there is no space.
                    Dim startOfMessagePos = foundMessage.IndexOf(" "c)
                    If startOfMessagePos < 0 Then
                        startOfMessagePos = Len(foundMessage)
                    End If
                    ' Messages starting with "-" are removed from the buffer but never raised to
                    ' listeners.
                    If Not foundMessage.StartsWith("-") Then
                        Dim cmd As String = foundMessage.Substring(0, startOfMessagePos).ToUpper
                        ' The first word is upper-cased, so "+connected" also matches. "+CONNECTED
                        ' Server ready" sets ServerInformation to "Server ready", while a bare
                        ' "+CONNECTED" sets it to an empty string.
                        If cmd = "+CONNECTED" Then
                            If startOfMessagePos < foundMessage.Length Then
                                ServerInformation = foundMessage.Substring(startOfMessagePos + 1)
                            Else
                                ServerInformation = ""
                            End If
                            RaiseEvent ServerInformationRecieved(Me, Nothing)
                        End If

                        RaiseEvent MessageReceived(Me, New MessageEventArgs(foundMessage))
                    End If
                Else
                    Exit While
                End If
            End If
        End While

    End Sub

    ''' <summary>
    ''' Raised when a connect or stream attempt fails with an error outside the listed codes; for a
    ''' non-socket exception the argument is Nothing because of the TryCast.
    ''' </summary>
    Public Event ConnectionException As Action(Of TCPConnection, SocketException)

    ''' <summary>
    ''' Finds the entry in the operating system's active TCP connection table whose local and remote
    ''' endpoints both match this client, and returns True only if that entry is Established. It
    ''' returns False when there is no client, no matching entry, or any exception.
    ''' </summary>
    Friend Function CheckSocketConnected() As Boolean
        ___BRDebug.EnterMethod2(DebugMode)

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        Try

            Dim tcpInfoArray = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
            Dim myConnection = (From x In tcpInfoArray
                                Where x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) AndAlso
             x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray

            'check this specific connection if the socket is still valid
            If Not myConnection Is Nothing AndAlso myConnection.Length > 0 Then
                If myConnection.First.State = System.Net.NetworkInformation.TcpState.Established Then
                    ___BRDebug.ExitMethod2(DebugMode, "Connection Established")
                    Return True
                Else
                    ___BRDebug.ExitMethod2(DebugMode, "Connection not established")
                    Return False
                End If
            Else
                'should never happen, we always should have found our one connection
                ___BRDebug.ExitMethod2(DebugMode, "Could not find connection")
                Return False
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("querying the connection list ", ex)
            'strange, we sometimes get exceptions querying the connection list
            ___BRDebug.ExitMethod2(DebugMode, "exception querying connection list")
            Return False
        End Try

    End Function
#End Region

#Region "Methods-Control/Command"

    ''' <summary>
    ''' Stop the connection and clear various properties
    ''' </summary>
    Public Sub StopConnection()
        ' Disconnecting is raised on every call, but nothing is closed until StartConnectionAsync
        ' has created a token source.
        ___BRDebug.EnterMethod2(DebugMode.Normal)

        _MetricsWatcher.TrackEvent("StopConnection",
                                   New Dictionary(Of String, String) From {{"status", ToInvariantString(_Status)}})

        RaiseEvent Disconnecting(Me, Nothing)

        'if we have a cancellation token source, cancel it
        If _CancelationTokenSource IsNot Nothing Then
            ' The token is cancelled before the client is closed, so the When filter in
            ' DoConnectAsync treats the resulting failure as a stop rather than reporting it, and
            ' the outer loop in StartConnectionAsync ends instead of reconnecting.
            _CancelationTokenSource.Cancel(False)
            CloseNetConnection()
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Stops re-entry while a close is running, for example when a StatusChanged or PropertyChanged
    ''' handler calls StopConnection again.
    ''' </summary>
    Private _CloseInProgress As Boolean

    Private Sub CloseNetConnection()
        ___BRDebug.EnterMethod2(DebugMode.Normal)

        If _CloseInProgress Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Already closing")
            Return
        End If

        _CloseInProgress = True

        ' Captured before Status is reset, because it decides whether Disconnected is raised at
        ' the end.
        Dim WasConnected = _Status >= StatusEnum.Connected

        If Not _TcpClient Is Nothing Then
            ' The local copy lets the field be cleared only if it still refers to this client, so
            ' a client created meanwhile by another connect is kept.
            Dim cpy = _TcpClient
            If cpy.Connected Then

                Try
                    ' Shutdown and close errors are ignored so that Dispose and the status reset
                    ' below still run.
                    cpy.Client.Shutdown(SocketShutdown.Both)
                    cpy.Client.Close()
                Catch ex As Exception
                    'do nothing
                End Try

            End If
            Try
                cpy.Dispose()
            Catch ex As Exception

            End Try
            If cpy Is _TcpClient Then
                _TcpClient = Nothing
            End If

        End If

        ' ServerInformation is cleared before Status becomes Disconnected, so StatusChanged
        ' handlers already see the empty value.
        ServerInformation = ""

        Status = StatusEnum.Disconnected
        _CloseInProgress = False

        If WasConnected Then
            RaiseEvent Disconnected(Me, Nothing)
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Send a message to the server
    ''' </summary>
    Public Function SendMessage(message As String, silentMode As Boolean) As Boolean
        ' This is a blocking write that never throws to the caller; every failure is turned into a
        ' False return.
        ___BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If
        ' A client still in the Connecting state is refused as well.
        If _Status < StatusEnum.Connected Then
            ___BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        Dim messageBytes() As Byte
        ' The text is encoded as ASCII, so a non-ASCII character is sent as "?". For example,
        ' "PING" with the null terminator becomes 5 bytes.
        messageBytes = System.Text.Encoding.ASCII.GetBytes(message & MessageTerminator)

        Try

            Dim Stream = _TcpClient.GetStream()
            If Stream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If

            Stream.Write(messageBytes, 0, messageBytes.Length)
            Stream.Flush()
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            ___BRDebug.ExitMethod2(DebugMode)

            Return True
        Catch ex2 As IOException
            ___BRDebug.ReportError($"IOException ", ex2)
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        Catch ex As ObjectDisposedException
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        End Try
    End Function

#End Region


#Region "Methods-Lifecycle"

    ''' <summary>
    ''' Only the debug level is set here; no connection exists until StartConnectionAsync is called.
    ''' </summary>
    Public Sub New(debug As DebugMode)
        Me.DebugMode = debug
    End Sub

#End Region

#Region "Methods-SocketNetwork"
    ''' <summary>
    ''' Runs for the whole life of the connection and cannot be awaited by callers. After each read
    ''' loop ends, for example because the server closed the socket, it connects again unless its
    ''' token was cancelled. It returns at the first failed connect.
    ''' </summary>
    Public Async Sub StartConnectionAsync(computerAddress As String, computerPort As Integer, silentMode As Boolean)
        ___BRDebug.EnterMethod2(DebugMode, $"computerAddress:{computerAddress},computerPort:{computerPort}")
        Dim props As New Dictionary(Of String, String) From {
            {"computerAddress", computerAddress},
            {"computerPort", ToInvariantString(computerPort)}
        }
        _MetricsWatcher.TrackEvent("StartConnectionAsync", props)


        ' An empty address or a port of zero makes the call a no-op.
        If computerAddress = "" Or computerPort = 0 Then
            ___BRDebug.ExitMethod2(DebugMode, "No address/port")
            Return
        End If

        If Not _TcpClient Is Nothing Then
            ' Same address and port with a live connection returns early. Otherwise the old
            ' connection is stopped before reconnecting.
            If computerAddress = _RemoteComputerAddress And computerPort = _RemoteComputerPort Then
                'if we have the same connection params, do not create a new connection
                'unless we have lost our connection
                If CheckSocketConnected() AndAlso _Status = StatusEnum.Connected Then

                    ' We need to check if we already have a connection in the status,
                    ' perhaps make some sort of connecting status? We don't want to reconnect every time...
                    ___BRDebug.ExitMethod2(DebugMode, "Already connecting/connected")
                    Return
                End If
                'else fall through and recreate the connection
            End If
            StopConnection()
        End If

        _RemoteComputerAddress = computerAddress
        _RemoteComputerPort = computerPort

        Dim connectionEstablished = False

        ' Cancelling any earlier source ends the loop of an earlier call; the local cts means this
        ' call keeps testing its own token even if the field is replaced later.
        If _CancelationTokenSource IsNot Nothing Then _CancelationTokenSource.Cancel(False)
        Dim cts = New CancellationTokenSource()
        _CancelationTokenSource = cts
        Do
            Dim result = Await DoConnectAsync(cts.Token, silentMode)
            If result = False Then
                ___BRDebug.ExitMethod2(DebugMode, "Failed to connect, Result:False")
                Return
            Else
                connectionEstablished = True
                Await DoNetworkLoopAsync(cts.Token)
            End If
        Loop Until cts.IsCancellationRequested
        ' When the loop ends by cancellation while still connected, the connection is closed here.
        If _Status >= StatusEnum.Connected Then CloseNetConnection()
        ___BRDebug.ExitMethod2(DebugMode, $"Was connected at least once, Result:{connectionEstablished}")
    End Sub

    ''' <summary>
    ''' Returns True at once if the current socket is still established. Otherwise it creates a new
    ''' IPv4 client with Nagle's algorithm off, so small messages are sent immediately, and retries
    ''' ConnectAsync until it connects or the token is cancelled.
    ''' </summary>
    Private Async Function DoConnectAsync(ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)

        ___BRDebug.EnterMethod2(DebugMode.Normal)

        If CheckSocketConnected() Then
            ___BRDebug.ExitMethod2(DebugMode, "Already Connected")
            Return True
        End If

        _TcpClient = New System.Net.Sockets.TcpClient(AddressFamily.InterNetwork) With {
            .NoDelay = True
        }

        Status = StatusEnum.Connecting

        ' There is no delay between attempts; a transient error goes straight into another
        ' ConnectAsync on the same client.
        Do Until _Status >= StatusEnum.Connected Or ct.IsCancellationRequested
            RaiseEvent Connecting(Me, Nothing)

            Try
                Dim debugMsg As String = String.Format("Connecting to {0}:{1}", _RemoteComputerAddress, _RemoteComputerPort)
                ___BRDebug.Append(debugMsg)

                Await _TcpClient.ConnectAsync(_RemoteComputerAddress, _RemoteComputerPort)

                debugMsg = "TcpClient.ConnectAsync request has completed"
                ___BRDebug.Append(debugMsg)

                Status = StatusEnum.Connected

                RaiseEvent Connected(Me, Nothing)

            Catch ex As Exception When ct.IsCancellationRequested
                ' StopConnection disposed the client while it was still connecting.
                ___BRDebug.ExitMethod2(DebugMode, "Stopped while connecting")
                Return False
            Catch sockEx As SocketException

                ' The listed codes are treated as transient: they fall through with no action and
                ' the loop tries again. Any other code closes the connection, raises
                ' ConnectionException and returns False.
                Select Case sockEx.NativeErrorCode
                    Case 10053 ' An established connection was aborted by the software in your host machine
                    Case 10054 ' An existing connection was forcibly closed by the remote host
                    Case 10060 ' A connection attempt failed because the connected party did not respond properly
                    Case 10061 ' No connection could be made because the target machine actively refused it
                    Case 11001 ' Host Not Found
                    Case 11002 ' Temporary error during host name resolution
                    Case 11004 ' The requested name is valid, but no data of the requested type was found (IP Address may have changed)
                    Case Else
                        Dim debugMsg As String = "Failed to connect (socketException) " & sockEx.NativeErrorCode.ToString
                        ___BRDebug.Append(debugMsg)
                        CloseNetConnection()
                        RaiseEvent ConnectionException(Me, sockEx)
                        ___BRDebug.ReportError(String.Format("connecting to a TCP Socket on '{0}:{1}' (Error {2})", _RemoteComputerAddress, _RemoteComputerPort, sockEx.NativeErrorCode), sockEx, silentMode)
                        ___BRDebug.ExitMethod2(DebugMode, "Failed with Socket Exception")
                        Return False
                End Select
            Catch ex As Exception
                Dim debugMsg As String = "Failed to connect (generalException) " & ex.ToString
                ___BRDebug.Append(debugMsg)
                CloseNetConnection()
                RaiseEvent ConnectionException(Me, TryCast(ex, SocketException))
                ___BRDebug.ReportError(String.Format("(general exception) connecting to '{0}:{1}'", _RemoteComputerAddress, _RemoteComputerPort), ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode, "Failed with General Exception")
                Return False
            End Try
        Loop

        ___BRDebug.ExitMethod2(DebugMode, "Status: " & _Status)
        ' This is False only when cancellation ended the loop before a connection was made.
        Return (_Status >= StatusEnum.Connected)

    End Function

    ''' <summary>
    ''' Reads until the stream ends or fails, the token is cancelled, the client is cleared, or
    ''' Status drops below Connected. It returns True for a clean end, so StartConnectionAsync
    ''' connects again.
    ''' </summary>
    Private Async Function DoNetworkLoopAsync(ct As CancellationToken) As Task(Of Boolean)

        ___BRDebug.EnterMethod2(DebugMode)

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        If Not CheckSocketConnected() Then
            ___BRDebug.ExitMethod2(DebugMode, "CheckSocketConnected returned false")
            Return Nothing
        End If

        Dim Stream As System.Net.Sockets.NetworkStream
        Try
            Stream = _TcpClient.GetStream()
            If Stream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "Couldn't get stream")
                Return False
            End If
        Catch ex As Exception
            Dim debugMsg As String = "Failed to get the network data stream (generalException) " & ex.ToString
            ___BRDebug.Append(debugMsg)
            CloseNetConnection()
            ___BRDebug.ReportError(String.Format("(general exception) while reading the stream for the connection to '{0}:{1}' ", _RemoteComputerAddress, _RemoteComputerPort), ex)
            ___BRDebug.ExitMethod2(DebugMode, "General exception getting stream")
            Return False
        End Try

        While Not ct.IsCancellationRequested AndAlso _TcpClient IsNot Nothing AndAlso _Status >= StatusEnum.Connected
            ' A fresh buffer the size of the client's receive buffer is allocated on every pass.
            Dim buffer(_TcpClient.ReceiveBufferSize - 1) As Byte
            Dim bytesRead As Integer
            Try

                ' Passing the token lets StopConnection interrupt a read that is waiting for data.
                bytesRead = Await Stream.ReadAsync(buffer, 0, buffer.Length, ct)

                If bytesRead > 0 Then
                    Dim clipped() As Byte = buffer.Take(bytesRead).ToArray

                    RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs With {.Bytes = clipped})

                    ' Each chunk is decoded on its own as ASCII, so bytes above 127 become "?".
                    Dim value As String = System.Text.ASCIIEncoding.ASCII.GetString(clipped)

                    RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(value))

                    AddToNetworkBuffer(value)
                Else
                    Dim debugMsg As String = "Read zero bytes from network stream - server terminated connection?"
                    ___BRDebug.Append(debugMsg)
                    'continuing to read after reading zero bytes
                    'results in constant reading of zero bytes
                    CloseNetConnection()
                    Exit While
                End If
            Catch ex As ObjectDisposedException
                ___BRDebug.ExitMethod2(DebugMode, "ObjectDisposed exception (client termination?)")
                Return True
            Catch sockEx As SocketException
                Dim debugMsg As String = "Failed to read data from stream (socketException) " & sockEx.NativeErrorCode.ToString
                ___BRDebug.Append(debugMsg)
                ' Every socket error closes the connection; only codes outside the listed set are
                ' reported.
                CloseNetConnection()

                Select Case sockEx.NativeErrorCode
                    Case 10053 ' An established connection was aborted by the software in your host machine
                    Case 10054 ' An existing connection was forcibly closed by the remote host
                    Case 10060 ' A connection attempt failed because the connected party did not respond properly
                    Case 10061 ' No connection could be made because the target machine actively refused it
                    Case 11001 ' Host Not Found
                    Case 11002 ' Temporary error during host name resolution
                    Case 11004 ' The requested name is valid, but no data of the requested type was found (IP Address may have changed)
                    Case Else
                        ___BRDebug.ReportError(String.Format("while a TCP Socket was connected to '{0}:{1}' (Error {2})", _RemoteComputerAddress, _RemoteComputerPort, sockEx.NativeErrorCode), sockEx)
                End Select
                ___BRDebug.ExitMethod2(DebugMode, $"Socket Exception {sockEx.NativeErrorCode.ToString}")
                Return False
            Catch ex As Exception
                Dim debugMsg As String = "Failed to read data from stream (generalException) " & ex.ToString
                ___BRDebug.Append(debugMsg)
                CloseNetConnection()
                ___BRDebug.ReportError(String.Format("(general exception) while connected to '{0}:{1}' ", _RemoteComputerAddress, _RemoteComputerPort), ex)
                ___BRDebug.ExitMethod2(DebugMode, "General exception")
                Return False
            End Try
        End While
        ___BRDebug.ExitMethod(DebugMode, $"Success, Status:{_Status.ToString}")
        Return True
    End Function
#End Region

    ''' <summary>
    ''' The values are ordered so that comparisons such as &gt;= Connected can stand for
    ''' "connected"; adding a state between them would change those checks.
    ''' </summary>
    Enum StatusEnum
        Disconnected = 0
        Connecting = 1
        Connected = 2
    End Enum
    Public Event StatusChanged As StatusChangedEventHandler

    Public Delegate Sub StatusChangedEventHandler(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' Only this class and subclasses can set it; PropertyChanged and StatusChanged are raised only
    ''' when the value really changes.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged("Status")
                RaiseEvent StatusChanged(Me, Nothing)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as Disconnected, the zero value.
    ''' </summary>
    Private _Status As StatusEnum
    ''' <summary>
    ''' Shared by StartConnectionAsync, which replaces it, and StopConnection, which cancels it.
    ''' </summary>
    Private _CancelationTokenSource As Threading.CancellationTokenSource
    Private _TcpClient As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Holds undelivered partial text between chunks; CloseNetConnection leaves it as is, so any
    ''' leftover text is joined to the first chunk of the next connection.
    ''' </summary>
    Private _NetworkBuffer As String = ""
    ''' <summary>
    ''' Same checks and encoding as SendMessage, but the write and flush are awaited with the
    ''' caller's token; a TaskCanceledException is reported and gives False, like every other
    ''' failure.
    ''' </summary>
    Public Async Function SendMessageAsync(message As String, silentMode As Boolean, ct As CancellationToken) As Task(Of Boolean)

        ___BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If
        If _Status < StatusEnum.Connected Then
            ___BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        Dim messageBytes() As Byte
        messageBytes = System.Text.Encoding.ASCII.GetBytes(message & MessageTerminator)

        Try

            Dim Stream = _TcpClient.GetStream()
            If Stream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If
            Await Stream.WriteAsync(messageBytes, 0, messageBytes.Length, ct)
            Await Stream.FlushAsync(ct)
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            ___BRDebug.ExitMethod2(DebugMode)

            Return True
        Catch ex2 As TaskCanceledException
            ___BRDebug.ReportError($"message Send was cancelled '{message}'", ex2)
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        Catch ex2 As IOException
            ___BRDebug.ReportError($"IOException ", ex2)
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        Catch ex As ObjectDisposedException
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode)
            Return False
        End Try

    End Function

End Class

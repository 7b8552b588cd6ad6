' Wraps one TcpClient connection to a remote host, turning the incoming byte stream into text
' messages split on a configurable terminator and raising events for connection state and for each
' message. StartConnectionAsync drives the lifecycle: it records the target, creates a fresh
' CancellationTokenSource, then alternates DoConnectAsync and DoNetworkLoopAsync until that token
' is cancelled, so a dropped connection is re-established automatically. The read loop decodes
' each chunk with Encoding.Default and hands it to AddToNetworkBuffer, which keeps partial data in
' _NetworkBuffer and raises MessageReceived once per complete message. StopConnection cancels the
' token and calls CloseNetConnection, which tears down the client, clears the buffer and server
' information, and sets Status back to Disconnected. SendMessage and SendMessageAsync append the
' terminator and write only while Status is Connected.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading

''' <summary>
''' Every property setter here raises PropertyChanged synchronously, and only when the value really
''' changes, so bound views see each state change once.
''' </summary>
Public Class TCPConnection
    Implements INotifyPropertyChanged

    'Encapsulates a connection to a tcpClient.

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass NameOf(...) so the event names stay in step if a property is renamed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Connecting is raised on every connect attempt, including retries, and Connected after
    ''' ConnectAsync completes. Disconnecting is raised at the start of every StopConnection.
    ''' Disconnected is raised only when a Connected state is being left.
    ''' </summary>
    Public Event Connecting(sender As TCPConnection, e As EventArgs)
    Public Event Connected(sender As TCPConnection, e As EventArgs)
    Public Event ServerInformationRecieved(sender As TCPConnection, e As EventArgs)
    Public Event Disconnecting(sender As TCPConnection, e As EventArgs)
    Public Event Disconnected(sender As TCPConnection, e As EventArgs)
    ''' <summary>
    ''' RawNetworkMessage carries each decoded read chunk before it is split into messages, and
    ''' RawBytesRecieved carries the exact bytes of that read.
    ''' </summary>
    Public Event RawNetworkMessage(sender As Object, e As MessageEventArgs)
    Public Event RawBytesRecieved(sender As TCPConnection, e As BytesReceivedEventArgs)
    ''' <summary>
    ''' MessageReceived carries one message without its terminator. In the XML special-handling case
    ''' the closing tag is kept in the text.
    ''' </summary>
    Public Event MessageReceived(sender As Object, e As MessageEventArgs)
    ''' <summary>
    ''' MessageSent carries the caller's text without the terminator, and is raised only after the
    ''' write and flush succeed.
    ''' </summary>
    Public Event MessageSent(sender As Object, e As MessageEventArgs)

    Private _ServerInformation As String
    Public Property ServerInformation As String
        Get
            Return _ServerInformation
        End Get
        Protected Set(value As String)
            ' The backing field starts as Nothing, so the first assignment always notifies, even
            ' when the value is "" as set by CloseNetConnection.
            If _ServerInformation Is Nothing OrElse Not _ServerInformation.Equals(value) Then
                _ServerInformation = value
                NotifyPropertyChanged(NameOf(ServerInformation))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the last requested endpoint. StartConnectionAsync compares against it to skip a
    ''' repeat request, and DoConnectAsync uses it for every attempt.
    ''' </summary>
    Private _RemoteComputerAddress As String = ""
    Private _RemoteComputerPort As Integer

    ''' <summary>
    ''' Returns the remote IP address as text, not a host name. It gives "" when there is no client,
    ''' when CheckSocketConnected reports no established connection, or when reading the endpoint
    ''' throws.
    ''' </summary>
    Public ReadOnly Property ServerName() As String
        Get
            If _TcpClient Is Nothing Then
                Return ""
            Else
                Dim ConnectedSocket As Socket = _TcpClient.Client
                If CheckSocketConnected() Then
                    Try
                        Return CType(ConnectedSocket.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
                    Catch ex As Exception
                        Return ""
                    End Try
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives 0 in the same cases where ServerName gives "".
    ''' </summary>
    Public ReadOnly Property ServerRemotePort() As Integer
        Get
            If _TcpClient Is Nothing Then
                Return 0
            Else
                Dim ConnectedSocket As Socket = _TcpClient.Client
                If CheckSocketConnected() Then
                    Try
                        Return CType(ConnectedSocket.RemoteEndPoint, System.Net.IPEndPoint).Port
                    Catch ex As Exception
                        Return 0
                    End Try
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing in the same cases where ServerName gives "".
    ''' </summary>
    Public ReadOnly Property ServerIpAddress() As IPAddress
        Get
            If _TcpClient Is Nothing Then
                Return Nothing
            Else
                Dim ConnectedSocket As Socket = _TcpClient.Client
                If CheckSocketConnected() Then
                    Try
                        Return CType(ConnectedSocket.RemoteEndPoint, System.Net.IPEndPoint).Address
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' By default every message on the wire ends with a single NUL character, both when sending and
    ''' when splitting received data.
    ''' </summary>
    Private Const DEFAULT_MESSAGETERMINATOR = vbNullChar
    Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR
    Public Property MessageTerminator As String
        Get
            Return _MessageTerminator
        End Get
        Set(value As String)
            ' Setting this to Nothing or "" makes AddToNetworkBuffer treat each received chunk as
            ' one whole message, and makes the send methods append nothing.
            If _MessageTerminator Is Nothing OrElse Not _MessageTerminator.Equals(value) Then
                _MessageTerminator = value
                NotifyPropertyChanged(NameOf(MessageTerminator))
            End If
        End Set
    End Property

    'StripLineFeeds - useful for servers that send LineFeeds in their responses (e.g. Kaltothek) - set this to "True"
    '       to remove any LineFeeds BEFORE looking for the first full message from the network buffer.
    Private ReadOnly _SpecialHandlingXMLPrefixes As New List(Of String)
    ''' <summary>
    ''' The list is returned by reference, so callers add prefixes to it directly. When the buffer
    ''' starts with one of these prefixes, the message ends at the matching XML closing tag followed
    ''' by the terminator, not at the first terminator.
    ''' </summary>
    Public ReadOnly Property SpecialHandlingXMLPrefixes As List(Of String)
        Get
            Return _SpecialHandlingXMLPrefixes
        End Get
    End Property

    ''' <summary>
    ''' The default is True, so every LF is removed from the buffer, including any inside message
    ''' text, while CR characters are kept.
    ''' </summary>
    Private _StripLineFeeds As Boolean = True
    Public Property StripLineFeeds As Boolean
        Get
            Return _StripLineFeeds
        End Get
        Set(value As Boolean)
            If Not _StripLineFeeds.Equals(value) Then
                _StripLineFeeds = value
                NotifyPropertyChanged(NameOf(StripLineFeeds))
            End If
        End Set
    End Property

    Public Property DebugMode As DebugMode = DebugMode.Off

    Public Event StatusChanged(sender As TCPConnection, e As EventArgs)
    ''' <summary>
    ''' Comparisons such as &gt;= Connected rely on this order: Disconnected, then Connecting, then
    ''' Connected.
    ''' </summary>
    Public Enum StatusEnum
        Disconnected
        Connecting
        Connected
    End Enum
    ''' <summary>
    ''' Starts as Disconnected, the enum's zero value.
    ''' </summary>
    Private _Status As StatusEnum
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(value As StatusEnum)
            ' StatusChanged is raised right after PropertyChanged, with Nothing as its event args.
            If Not _Status.Equals(value) Then
                _Status = value
                NotifyPropertyChanged(NameOf(Status))
                RaiseEvent StatusChanged(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' One source is created per StartConnectionAsync call. Cancelling it ends that call's
    ''' reconnect loop and any pending ReadAsync.
    ''' </summary>
    Private _CancelationTokenSource As CancellationTokenSource
    Private _TcpClient As TcpClient
    ''' <summary>
    ''' Holds decoded text that has been received but not yet closed by a terminator.
    ''' </summary>
    Private _NetworkBuffer As String = ""

    ''' <summary>
    ''' The exception argument is Nothing when the failure was not a SocketException, because of the
    ''' TryCast in DoConnectAsync.
    ''' </summary>
    Public Event ConnectionException As Action(Of TCPConnection, SocketException)

    ''' <summary>
    ''' Set for the duration of CloseNetConnection, so a StatusChanged or PropertyChanged handler
    ''' that calls StopConnection during the close returns at once.
    ''' </summary>
    Private _CloseInProgress As Boolean

    ''' <summary>
    ''' No connection is made here; nothing happens on the network until StartConnectionAsync is
    ''' called.
    ''' </summary>
    Public Sub New(debug As DebugMode)
        Me.DebugMode = debug
    End Sub

#Region "Connection and Status functions"
    ''' <summary>
    ''' Appends a chunk, then pulls out as many complete messages as the buffer holds, leaving any
    ''' trailing partial message for the next call. Example with the NUL terminator: the buffer
    ''' "+CONNECTED v1", NUL, "OK" yields ServerInformation "v1" and MessageReceived "+CONNECTED
    ''' v1", and leaves "OK" buffered.
    ''' </summary>
    Private Sub AddToNetworkBuffer(newMessage As String)
        ' CR and LF are shown as escape sequences so the debug line stays on one line.
        Dim LocalDebugMode As String = "TCPConnection:DataArrival: " & newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n")
        ___BRDebug.Append(LocalDebugMode, DebugMode, DebugIndent.None)

        _NetworkBuffer &= newMessage

        'If _StripLinefeeds is set then strip them out from the network buffer immediately after loading new messages in.
        'This is useful if a server which puts line-feeds in its replies as well as the final CR that usually
        'gets stripped out by simply removing any LineFeeds BEFORE processing.
        If _StripLineFeeds Then
            _NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
        End If

        ' Each pass extracts at most one message. The loop stops when the buffer empties or no
        ' terminator is found.
        While _NetworkBuffer <> ""
            ' The terminator is reset on each pass, so special handling applies only to a message
            ' whose own start matches a prefix.
            Dim ActualTerminator = _MessageTerminator
            Dim SpecialHandlingTriggered As Boolean = False
            If _SpecialHandlingXMLPrefixes.Count > 0 Then
                For Each sht As String In _SpecialHandlingXMLPrefixes
                    ' Only the first matching prefix is used, because of the Exit For below.
                    If _NetworkBuffer.StartsWith(sht) Then
                        'Get current message ID, then check the prefix matches - this might not actually be
                        'appropriate to hard code here, but as it would only be called if the user has set the 
                        'specialhandling flag, seems reasonable to put it here.
                        Dim startPos = 0
                        ModGeneral.ParseLine(_NetworkBuffer, 0, ",", startPos, True, True)
                        ' Special handling proceeds only when ParseLine leaves startPos above
                        ' zero; otherwise the normal terminator is used.
                        If startPos > 0 Then
                            ' Mid is 1-based, so startPos + 1 takes the text just after startPos.
                            Dim newLine As String = Mid(_NetworkBuffer, startPos + 1).Trim

                            If newLine > "" Then
                                'Extract the XML node so that we can end on the correct terminator.
                                Dim xPos = InStr(newLine, " ")
                                Dim xPos2 = InStr(newLine, ">")
                                ' Without a ">" the node name is not complete yet, so the whole
                                ' method returns and leaves the buffer as it is until more data
                                ' arrives; messages already extracted in this call have already
                                ' been raised.
                                If xPos2 <= 0 Then Exit Sub
                                ' A space before the first ">" means the tag has attributes, so
                                ' the node name ends at that space.
                                If xPos > 0 And xPos < xPos2 Then xPos2 = xPos

                                Dim nodeName = Mid(newLine, 2, xPos2 - 2)
                                ActualTerminator = "</" & nodeName & ">" & _MessageTerminator

                                SpecialHandlingTriggered = True
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If


            Dim endPosition As Integer
            Dim completeMessage As String = ""
            ' With no terminator, the whole buffer is one message. Emptying it ends the loop after
            ' this pass.
            If String.IsNullOrEmpty(ActualTerminator) Then
                'No message terminator - grab all the data.
                completeMessage = _NetworkBuffer
                _NetworkBuffer = ""
                RaiseEvent MessageReceived(Me, New MessageEventArgs(completeMessage))
            Else
                'Find the next terminator - this can be one or two characters long
                'determine how long the terminator string is
                endPosition = _NetworkBuffer.IndexOf(ActualTerminator, StringComparison.OrdinalIgnoreCase)

                ' The search is ordinal but ignores case, so a closing tag such as "</ITEM>" also
                ' matches.
                If endPosition >= 0 Then
                    ' Special handling keeps the closing tag but drops the trailing terminator.
                    ' Example: with ActualTerminator "</Item>" plus NUL (8 characters), the length
                    ' is endPosition + 8 - 1, which ends just after ">".
                    If SpecialHandlingTriggered Then
                        completeMessage = _NetworkBuffer.Substring(0, endPosition + ActualTerminator.Length - _MessageTerminator.Length)
                    Else
                        completeMessage = _NetworkBuffer.Substring(0, endPosition)
                    End If
                    'Remove the message amd it's terminator from the buffer.
                    _NetworkBuffer = _NetworkBuffer.Substring(endPosition + ActualTerminator.Length)

                    ' The message type is the text up to the first space, or the whole message
                    ' when there is no space.
                    Dim messageLength As Integer = completeMessage.IndexOf(" "c)
                    If (messageLength < 0) Then
                        messageLength = Len(completeMessage)
                    End If

                    ' Messages starting with "-" have already been removed from the buffer and are
                    ' dropped without raising MessageReceived.
                    If (completeMessage.StartsWith("-")) Then
                        Continue While
                    End If

                    ' The type is upper-cased, so "+connected" is also recognised.
                    Dim receivedMessageType As String = completeMessage.Substring(0, messageLength).ToUpper()
                    If (receivedMessageType = "+CONNECTED") Then
                        ' Server information is everything after the first space, or "" when the
                        ' message has no space.
                        ServerInformation = If(messageLength < completeMessage.Length, completeMessage.Substring(messageLength + 1), "")
                        RaiseEvent ServerInformationRecieved(Me, Nothing)
                    End If
                    ' This is raised for "+CONNECTED" messages too, after
                    ' ServerInformationRecieved.
                    RaiseEvent MessageReceived(Me, New MessageEventArgs(completeMessage))
                Else
                    'No terminator found
                    Exit While
                End If
            End If
        End While

    End Sub

    <DebuggerDisplay("{MessageText}")>
    Public NotInheritable Class MessageEventArgs
        Inherits EventArgs
        Public MessageText As String
        Public Sub New(messageText As String)
            Me.MessageText = messageText
        End Sub
    End Class

    ''' <summary>
    ''' Filled through an object initializer in the read loop with exactly the bytes of one read.
    ''' </summary>
    Public Class BytesReceivedEventArgs
        Inherits EventArgs
        Public Bytes As Byte()
    End Class

    ''' <summary>
    ''' Looks up the system's active TCP connection table for an entry whose local and remote
    ''' endpoints both match this client's socket. It returns True only when that entry is
    ''' Established. The whole table is enumerated on every call, including every read of
    ''' ServerName, ServerRemotePort and ServerIpAddress. Any exception during the lookup gives
    ''' False.
    ''' </summary>
    Friend Function CheckSocketConnected() As Boolean
        Dim LocalDebugMode = Me.DebugMode
        ___BRDebug.EnterMethod2(LocalDebugMode, "")
        Me.DebugMode = LocalDebugMode
        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        Try
            Dim tcpInfo() = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Where(Function(x) x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) AndAlso x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray()

            If tcpInfo IsNot Nothing AndAlso tcpInfo.Length > 0 Then
                ' Only the first matching entry is checked.
                If tcpInfo.First().State = TcpState.Established Then
                    ___BRDebug.ExitMethod2(DebugMode, "Connection Established")
                    Return True
                Else
                    ___BRDebug.ExitMethod2(DebugMode, "Connection not established")
                    Return False
                End If
            Else
                ___BRDebug.ExitMethod2(DebugMode, "Could not find connection")
                Return False
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("querying the connection list ", ex, True)
            ___BRDebug.ExitMethod2(DebugMode, "exception querying connection list")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Disconnecting is raised even when nothing was ever connected. Cancel and close run only once
    ''' StartConnectionAsync has created a token source.
    ''' </summary>
    Public Sub StopConnection()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim parameters As New Dictionary(Of String, String) From {
            {"status", ToInvariantString(_Status)}
        }
        RaiseEvent Disconnecting(Me, Nothing)

        If _CancelationTokenSource IsNot Nothing Then
            ' Cancelling ends StartConnectionAsync's loop and interrupts a pending ReadAsync. The
            ' close right after tears down the socket without waiting for those loops to notice.
            _CancelationTokenSource.Cancel(False)
            CloseNetConnection()
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Can be reached from StopConnection, from the read loop and from connect failures, so it must
    ''' tolerate a client that is already gone.
    ''' </summary>
    Private Sub CloseNetConnection()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        If _CloseInProgress Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Already closing")
            Return
        End If
        _CloseInProgress = True
        ' Captured before Status is reset, so a close during a failed connect attempt (Status
        ' Connecting) does not raise Disconnected.
        Dim WasConnected = _Status >= StatusEnum.Connected

        If _TcpClient IsNot Nothing Then
            'Take a local copy of the TCPClient Object and close this down carefully, ignoring exceptions (we're closing it anyway).
            'We do this because at this point we're running as a thread, and the main application may try to reallocate a new
            'thread as soon as we drop the status flag - so we can't afford to clear this down and wait for exceptions before
            'trying again.
            Dim LocalTCPClient As TcpClient = _TcpClient

            ' Shutdown is attempted only on a connected socket, but the client is disposed below
            ' in every case.
            If LocalTCPClient.Connected Then
                Try
                    'on localhost we get exceptions as the other end disconnects, close the release the client, ignore exceptions.
                    LocalTCPClient.Client.Shutdown(SocketShutdown.Both)
                    LocalTCPClient.Client.Close()
                Catch ex As Exception
                    'do nothing
                End Try
            End If

            Try
                LocalTCPClient.Dispose()
            Catch ex As Exception
                'do nothing
            End Try

            'Only clear our instance of the TCP object if the version we want to close is the current one.
            If LocalTCPClient Is _TcpClient Then
                _TcpClient = Nothing
            End If
        End If

        'ClearDown the network buffer.
        _NetworkBuffer = ""

        'Clear the server information
        ServerInformation = ""

        ' The status change is raised while _CloseInProgress is still True, so handlers cannot
        ' re-enter the close.
        Status = StatusEnum.Disconnected
        ' Cleared before Disconnected is raised, so a Disconnected handler can begin a new
        ' connection and later close it normally.
        _CloseInProgress = False

        If WasConnected Then
            'Notify any objects of changes to the connector status.
            RaiseEvent Disconnected(Me, Nothing)
        End If
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Synchronous version: it blocks the caller until the write and flush finish. It returns False
    ''' instead of throwing. silentMode is passed only for unexpected exception types; IOException
    ''' is always reported with True.
    ''' </summary>
    Public Function SendMessage(message As String, silentMode As Boolean) As Boolean

        Dim LocalDebugMode = Me.DebugMode
        ___BRDebug.EnterMethod2(LocalDebugMode, $"message:'{message}'")
        Me.DebugMode = LocalDebugMode

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        ' A connection that is still in Connecting is rejected as well.
        If _Status < StatusEnum.Connected Then
            ___BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        'Encode the string into a byte array using the Ansii character set.
        Dim textBuffer As Byte() = Text.Encoding.Default.GetBytes(message & MessageTerminator)
        Try


            ' Begin sending the data to the remote device.
            Dim NetStream = _TcpClient.GetStream()
            If NetStream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If
            NetStream.Write(textBuffer, 0, textBuffer.Length)
            ' Ensure the data gets sent immediately if there are no further write commands.
            NetStream.Flush()


            RaiseEvent MessageSent(Me, New MessageEventArgs(message))
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return True

        Catch ex As System.IO.IOException
            ___BRDebug.ReportError($"IOException ", ex, True)
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As ObjectDisposedException
            'Don't throw an exception - usually happens when the program closes
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        End Try
    End Function
#End Region

#Region "Connection management code"
    ''' <summary>
    ''' As an Async Sub, it returns to the caller at its first Await. Its progress is seen only
    ''' through events and Status.
    ''' </summary>
    Public Async Sub StartConnectionAsync(computerAddress As String, computerPort As Integer, silentMode As Boolean)
        Dim LocalDebugMode = DebugMode
        ___BRDebug.EnterMethod2(LocalDebugMode, $"computerAddress:{computerAddress},computerPort:{computerPort}")
        DebugMode = LocalDebugMode

        Dim parameters As New Dictionary(Of String, String) From {
            {"computerAddress", computerAddress},
            {"computerPort", ToInvariantString(computerPort)}
        }

        ' An empty address or a zero port returns without raising any event.
        If computerAddress = "" Or computerPort = 0 Then
            ' No remote address set!
            ___BRDebug.ExitMethod2(DebugMode, "No address/port")
            Return
        End If

        If _TcpClient IsNot Nothing Then
            Dim LocalTCPClient As TcpClient = _TcpClient
            ' A repeat request for the same endpoint that is already established and Connected is
            ' ignored. Any other request stops the existing connection first, which raises
            ' Disconnecting.
            If computerAddress = _RemoteComputerAddress And computerPort = _RemoteComputerPort Then
                If CheckSocketConnected() AndAlso _Status = StatusEnum.Connected Then
                    ___BRDebug.ExitMethod2(DebugMode, "Already connecting/connected")
                    Return
                End If
            End If
            StopConnection()
        End If

        Dim WasConnected = False
        _RemoteComputerAddress = computerAddress
        _RemoteComputerPort = computerPort

        If _CancelationTokenSource IsNot Nothing Then
            _CancelationTokenSource.Cancel(False)
        End If
        ' The local reference means this loop watches only its own token, so a later
        ' StartConnectionAsync that cancels it ends this loop.
        Dim LocalCancelationTokenSource As New CancellationTokenSource()
        _CancelationTokenSource = LocalCancelationTokenSource

        ' When the read loop ends without cancellation, for example because the server closed or a
        ' read failed, this reconnects. It stops for good when DoConnectAsync returns False. The
        ' read loop's Boolean result is not used.
        Do
            If Await DoConnectAsync(LocalCancelationTokenSource.Token, silentMode) Then
                WasConnected = True
                Await DoNetworkLoopAsync(LocalCancelationTokenSource.Token)
            Else
                ___BRDebug.ExitMethod2(DebugMode, "Failed to connect, Result:False")
                Return
            End If
        Loop Until LocalCancelationTokenSource.IsCancellationRequested
        ' After cancellation, this closes only if the connection is still marked Connected, so it
        ' does not close twice.
        If _Status >= StatusEnum.Connected Then
            CloseNetConnection()
        End If
        ___BRDebug.ExitMethod2(DebugMode, $"Was connected at least once, Result:{WasConnected}")
    End Sub

    ''' <summary>
    ''' An already established socket is reused and the method returns True without creating a new
    ''' client. Otherwise it creates an IPv4 client with NoDelay, so small messages are sent
    ''' immediately.
    ''' </summary>
    Private Async Function DoConnectAsync(ct As CancellationToken, silentMode As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        If CheckSocketConnected() Then
            ' Already connected
            ___BRDebug.ExitMethod2(DebugMode, "Already Connected")
            Return True
        End If

        _NetworkBuffer = ""

        ' Start connecting
        _TcpClient = New TcpClient(AddressFamily.InterNetwork)
        _TcpClient.NoDelay = True

        Status = StatusEnum.Connecting
        ' On the SocketException codes listed below, the Select does nothing and this loop retries
        ' at once on the same client, raising Connecting again. It keeps going until connected or
        ' cancelled.
        Do Until _Status >= StatusEnum.Connected Or ct.IsCancellationRequested
            RaiseEvent Connecting(Me, Nothing)

            'Create an asynchronous call to connect to the remote computer.
            Try
                ___BRDebug.Append($"Connecting to {Me._RemoteComputerAddress}:{Me._RemoteComputerPort}", DebugMode.Normal, DebugIndent.None)
                Await _TcpClient.ConnectAsync(Me._RemoteComputerAddress, Me._RemoteComputerPort)
                ___BRDebug.Append("TcpClient.ConnectAsync request has completed", DebugMode.Normal, DebugIndent.None)
                Status = StatusEnum.Connected
                RaiseEvent Connected(Me, Nothing)
            Catch exc As Exception When ct.IsCancellationRequested
                ' StopConnection disposed the client while it was still connecting.
                ___BRDebug.ExitMethod2(DebugMode, "Stopped while connecting")
                Return False
            Catch exc As SocketException
                Select Case exc.NativeErrorCode
                    Case 10061 ' Connection Refused
                    Case 10053, 10054, 10060 ' Connection aborted, reset or timed out
                    Case 11001, 11002, 11004 ' 11001=HostNotResolved 11002=TryAgain 11004=DNS - No Record
                    ' Any other socket error is fatal: the connection is closed and
                    ' ConnectionException is raised before the error is reported.
                    Case Else
                        ___BRDebug.Append("Failed to connect (socketException) " & exc.NativeErrorCode.ToString(), DebugMode.Normal, DebugIndent.None)
                        CloseNetConnection()
                        RaiseEvent ConnectionException(Me, exc)
                        ___BRDebug.ReportError($"connecting to a TCP Socket on '{_RemoteComputerAddress}:{_RemoteComputerPort}' (Error {exc.NativeErrorCode})", exc, silentMode)
                        ___BRDebug.ExitMethod2(DebugMode, "Failed with Socket Exception")
                        Return False
                End Select
            Catch exc As Exception
                ___BRDebug.Append("Failed to connect (generalException) " & exc.ToString(), DebugMode.Normal, DebugIndent.None)
                CloseNetConnection()
                ' TryCast gives Nothing here unless the exception is a SocketException.
                RaiseEvent ConnectionException(Me, TryCast(exc, SocketException))
                ___BRDebug.ReportError($"(general exception) connecting to '{_RemoteComputerAddress}:{_RemoteComputerPort}'", exc, silentMode)
                ___BRDebug.ExitMethod2(DebugMode, "Failed with General Exception")
                Return False
            End Try

        Loop

        ___BRDebug.ExitMethod2(DebugMode, "Status: " & _Status)
        Return _Status >= StatusEnum.Connected
    End Function

    ''' <summary>
    ''' Reads until cancellation, until the client is cleared, or until Status drops below
    ''' Connected. It returns True on a normal exit, a server close or a disposed stream, and False
    ''' on a read error. Every error path closes the connection first.
    ''' </summary>
    Private Async Function DoNetworkLoopAsync(ct As CancellationToken) As Task(Of Boolean)

        Dim LocalDebugMode = DebugMode
        ___BRDebug.EnterMethod2(LocalDebugMode, "")
        DebugMode = LocalDebugMode


        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        If Not CheckSocketConnected() Then
            ___BRDebug.ExitMethod2(DebugMode, "CheckSocketConnected returned false")
            Return False
        End If

        Dim NetStream As NetworkStream
        Try
            NetStream = _TcpClient.GetStream()

            If NetStream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "Couldn't get stream")
                Return False
            End If

        Catch ex As Exception
            ___BRDebug.Append("Failed to get the network data stream (generalException) " & ex.ToString(), DebugMode.Normal, DebugIndent.None)
            CloseNetConnection()
            ___BRDebug.ReportError($"(general exception) while reading the stream for the connection to '{_RemoteComputerAddress}:{_RemoteComputerPort}' ", ex, True)
            ___BRDebug.ExitMethod2(DebugMode, "General exception getting stream")
            Return False
        End Try

        Do Until ct.IsCancellationRequested OrElse _TcpClient Is Nothing OrElse _Status < StatusEnum.Connected
            Dim totalBytesRead As Integer
            Try

                ' A new buffer sized to the client's ReceiveBufferSize is allocated for each read.
                Dim rawBuffer = New Byte(_TcpClient.ReceiveBufferSize - 1) {}
                ' Passing the token lets StopConnection interrupt a read that is waiting.
                totalBytesRead = Await NetStream.ReadAsync(rawBuffer, 0, rawBuffer.Length, ct)
                If totalBytesRead > 0 Then
                    ' Only the bytes actually read are copied, so the events and the decoder never
                    ' see stale buffer contents.
                    Dim actualBytes = rawBuffer.Take(totalBytesRead).ToArray()
                    RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs() With {.Bytes = actualBytes})

                    Dim rawMessage = Encoding.Default.GetString(actualBytes)
                    'Trace raw message converted with ascii encoding to string
                    RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(rawMessage))
                    AddToNetworkBuffer(rawMessage)
                Else
                    ' The server has terminated the connection.
                    ___BRDebug.Append("Read zero bytes from network stream - server terminated connection?", DebugMode.Normal, DebugIndent.None)
                    ' A zero-byte read means the peer closed the connection. StartConnectionAsync
                    ' will reconnect unless its token has been cancelled.
                    CloseNetConnection()
                    Exit Do
                End If

            Catch ex As ObjectDisposedException
                'Don't throw an exception - usually happens when the program closes.
                _NetworkBuffer = ""
                ___BRDebug.ExitMethod2(DebugMode, "ObjectDisposed exception (client termination?)")
                ' Here the client was disposed by CloseNetConnection while the read was pending,
                ' so no further close is done.
                Return True
            Catch ex As SocketException
                ___BRDebug.Append("Failed to read data from stream (socketException) " & ex.NativeErrorCode.ToString(), DebugMode.Normal, DebugIndent.None)
                ' The connection is closed before the code is checked, and the listed codes are
                ' not reported.
                CloseNetConnection()
                Select Case ex.NativeErrorCode
                    Case 10061 ' Connection Actively Refused
                    Case 10053, 10054, 10060 ' Connection aborted, reset or timed out
                    Case 11001, 11002, 11004 ' 11001=HostNotResolved 11002=TryAgain 11004=DNS - No Record
                    Case Else
                        'Only report errors normally
                        ___BRDebug.ReportError($"while a TCP Socket was connected to '{_RemoteComputerAddress}:{_RemoteComputerPort}' (Error {ex.NativeErrorCode})", ex, True)
                End Select
                ___BRDebug.ExitMethod2(DebugMode, $"Socket Exception {ex.NativeErrorCode.ToString()}")
                Return False
            Catch ex As Exception
                ___BRDebug.Append("Failed to read data from stream (generalException) " & ex.ToString(), DebugMode.Normal, DebugIndent.None)
                CloseNetConnection()
                ___BRDebug.ReportError($"(general exception) while connected to '{_RemoteComputerAddress}:{_RemoteComputerPort}' ", ex, True)
                ___BRDebug.ExitMethod2(DebugMode, "General exception")
                Return False
            End Try


        Loop

        ___BRDebug.ExitMethod(DebugMode, $"Success, Status:{_Status.ToString()}")
        Return True
    End Function

    ''' <summary>
    ''' Same checks and return values as SendMessage, but it awaits the write and flush. The token
    ''' can cancel either one, which is logged and gives False.
    ''' </summary>
    Public Async Function SendMessageAsync(message As String, silentMode As Boolean, ct As CancellationToken) As Task(Of Boolean)
        Dim LocalDebugMode = DebugMode
        ___BRDebug.EnterMethod2(LocalDebugMode, $"message:'{message}'")
        DebugMode = LocalDebugMode

        If _TcpClient Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        If _Status < StatusEnum.Connected Then
            ___BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        'Encode the string into a byte array using the Ansii character set.
        Dim textBuffer As Byte() = Text.Encoding.Default.GetBytes(message & MessageTerminator)
        Try
            ' Begin sending the data to the remote device.
            Dim NetStream = _TcpClient.GetStream()
            If NetStream Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If
            Await NetStream.WriteAsync(textBuffer, 0, textBuffer.Length, ct)
            ' Ensure the data gets sent immediately if there are no further write commands.
            Await NetStream.FlushAsync(ct)

            RaiseEvent MessageSent(Me, New MessageEventArgs(message))
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return True

        Catch ex As TaskCanceledException
            ___BRDebug.ReportError($"message Send was cancelled '{message}'", ex, True)
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As System.IO.IOException
            ___BRDebug.ReportError($"IOException ", ex, True)
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As ObjectDisposedException
            'Don't throw an exception - usually happens when the program closes
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode, "")
            Return False
        End Try
    End Function
#End Region
End Class

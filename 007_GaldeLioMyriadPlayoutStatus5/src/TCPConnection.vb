' Wraps a TcpClient in an event-driven connection that connects, reads incoming text, splits it
' into messages and sends messages with a terminator appended. StartConnectionAsync creates a
' cancellation source and repeats DoConnectAsync then DoNetworkLoopAsync, so a connection that the
' server ends is opened again until StopConnection cancels that source. Each read is raised as raw
' bytes and raw text, then appended to _NetworkBuffer by AddToNetworkBuffer, which cuts out each
' complete message by MessageTerminator, or by an XML closing tag for registered prefixes, and
' raises MessageReceived. CloseNetConnection is the shared teardown that drops the client, clears
' the buffer and ServerInformation and sets Status to Disconnected. Status is ordered
' Disconnected, Connecting, Connected, and most methods test it with comparisons such as >=
' Connected.
Imports System.ComponentModel
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

''' <summary>
''' Wrapper to get around some of the issues with the MS-winsock control.
''' No scope for building control arrays but that get worked around with dynamic creation
''' 
''' </summary>
''' <remarks></remarks>
Public Class TCPConnection
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name; the setters in this class call it only when the
    ''' stored value actually changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Fires once we are actively connecting to a remote computer
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event Connecting(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' Fires when we have connected to a computer - no guarantees that it will stay connected
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event Connected(sender As TCPConnection, e As EventArgs)

    Private _ServerInformation As String
    ''' <summary>
    ''' When connected, the +CONNECTED message that gives information about the server (possibly other stuff)
    ''' </summary>
    ''' <value>The server information.</value>
    Public Property ServerInformation As String
        Get
            Return Me._ServerInformation
        End Get
        Protected Set(value As String)
            ' The Nothing test comes first so Equals is never called on a null field; while the
            ' field is still Nothing, any assignment raises a change.
            If Me._ServerInformation Is Nothing OrElse Not Me._ServerInformation.Equals(value) Then
                Me._ServerInformation = value
                NotifyPropertyChanged("ServerInformation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the remote address as text only while the OS reports the connection as established;
    ''' a missing client, an unestablished connection or an unreadable endpoint all give an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property ServerName As String
        Get
            If Me._TcpClient Is Nothing Then
                Return ""
            End If
            ' The endpoint is read from the underlying Socket because TcpClient gives no direct
            ' access to the remote address.
            Dim s As Socket = Me._TcpClient.Client

            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Address.ToString()
                Catch ex As Exception
                    Return ""
                End Try
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Return Nothing in an Integer property yields 0, so callers get port 0 whenever the
    ''' connection is absent or not established.
    ''' </summary>
    Public ReadOnly Property ServerRemotePort As Integer
        Get
            If Me._TcpClient Is Nothing Then
                Return Nothing
            End If

            Dim s As Socket = Me._TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Port
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same checks as ServerName, but callers get Nothing rather than an empty string when no
    ''' established connection exists.
    ''' </summary>
    Public ReadOnly Property ServerIpAddress As System.Net.IPAddress
        Get
            If Me._TcpClient Is Nothing Then
                Return Nothing
            End If
            Dim s As Socket = Me._TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Return DirectCast(s.RemoteEndPoint, IPEndPoint).Address
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Fires when the remote server tells us something - used to detect if the server is going down
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event ServerInformationRecieved(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' Fires once we are actively disconnecting
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event Disconnecting(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' Fires once we have been disconnected from a remote server
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event Disconnected(sender As TCPConnection, e As EventArgs)

    ''' <summary>
    ''' provides the data back before any parsing has taken place
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event RawNetworkMessage(sender As Object, e As MessageEventArgs)

    ''' <summary>
    ''' Raw bytes recieved from the network stream
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event RawBytesRecieved(sender As TCPConnection, e As BytesReceivedEventArgs)

    ''' <summary>
    ''' Fires when we have a buffer full of data. data consists of everything up to
    ''' the message terminator and does not contain the message terminator.
    ''' Possibly contains empty strings
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event MessageReceived(sender As Object, e As MessageEventArgs)

    ''' <summary>
    ''' Fires when we have sent a buffer full of data. data consists of everything up to
    ''' the message terminator and does not contain the message terminator.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event MessageSent(sender As Object, e As MessageEventArgs)

    ''' <summary>
    ''' The last requested target; DoConnectAsync connects to it and StartConnectionAsync compares
    ''' against it to spot a repeat request for the same endpoint.
    ''' </summary>
    Private _RemoteComputerAddress As String = ""
    Private _RemoteComputerPort As Int32

    ''' <summary>
    ''' vbNullChar is one character of code 0, so by default messages are split on that character
    ''' and SendMessage appends it. If the terminator is set to empty or Nothing, AddToNetworkBuffer
    ''' hands over whatever is buffered as one message and sends add nothing.
    ''' </summary>
    Private Const DEFAULT_MESSAGETERMINATOR As String = vbNullChar 'A null string by default
    Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR
    Public Property MessageTerminator() As String
        Get
            Return Me._MessageTerminator
        End Get
        Set(ByVal Value As String)
            If Me._MessageTerminator Is Nothing OrElse Not Me._MessageTerminator.Equals(Value) Then
                Me._MessageTerminator = Value
                NotifyPropertyChanged("MessageTerminator")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returned by reference, so callers register prefixes by adding to the list itself. A buffer
    ''' starting with one of them is treated as a message that ends at the closing tag of the XML
    ''' element that follows, not at the first terminator.
    ''' </summary>
    Private _SpecialHandlingXMLPrefixes As New List(Of String)

    Public ReadOnly Property SpecialHandlingXMLPrefixes() As List(Of String)
        Get
            Return _SpecialHandlingXMLPrefixes
        End Get
    End Property

    ''' <summary>
    ''' When True every line feed is removed from the whole accumulated buffer before splitting, so
    ''' they never reach MessageReceived; carriage returns are kept.
    ''' </summary>
    Private _StripLineFeeds As Boolean = True
    Public Property StripLineFeeds As Boolean
        Get
            Return _StripLineFeeds
        End Get
        Set(ByVal value As Boolean)
            If Not Me._StripLineFeeds.Equals(value) Then
                _StripLineFeeds = value
                NotifyPropertyChanged("StripLineFeeds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed to the BRDebug calls to control how much tracing this connection writes; changing it
    ''' raises no change notification.
    ''' </summary>
    Private _DebugMode As DebugMode = DebugMode.Off
    Public Property DebugMode As DebugMode
        Get
            Return Me._DebugMode
        End Get
        Set(ByVal value As DebugMode)
            Me._DebugMode = value
        End Set
    End Property


    Public Event StatusChanged(sender As TCPConnection, e As EventArgs)
    Private _Status As StatusEnum
    ''' <summary>
    ''' Only a real change is stored; it then raises PropertyChanged followed by StatusChanged, the
    ''' latter with Nothing as its EventArgs.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return Me._Status
        End Get
        Protected Set(value As StatusEnum)
            If Not Me._Status.Equals(value) Then
                Me._Status = value
                NotifyPropertyChanged("Status")
                RaiseEvent StatusChanged(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cancellationtoken for our network operations async.
    ''' </summary>
    ''' <remarks></remarks>
    Private _CancelationTokenSource As CancellationTokenSource

    Private _TcpClient As System.Net.Sockets.TcpClient

    ''' <summary>
    ''' Holds received text not yet cut into messages, which may be a partial message waiting for
    ''' more data. It is emptied when connecting, on close and on ObjectDisposedException so stale
    ''' fragments never join the next connection's data.
    ''' </summary>
    Private _NetworkBuffer As String = ""

    ''' <summary>
    ''' Add to the network buffer; split on messageterminator and raise MessageReceived event
    ''' </summary>
    ''' <param name="newMessage">Text to add to the network stream</param>
    ''' <remarks></remarks>
    ''' 
    Private Sub AddToNetworkBuffer(ByVal newMessage As String)
        ' CR and LF are shown as \r and \n so each chunk stays on one trace line.
        BRDebug.Append("TCPConnection:DataArrival: " & newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n"), Me.DebugMode)
        Me._NetworkBuffer = Me._NetworkBuffer & newMessage

        ' Runs on the whole buffer each call, so line feeds left from earlier chunks are removed
        ' too.
        If Me.StripLineFeeds Then
            Me._NetworkBuffer = Me._NetworkBuffer.Replace(vbLf, "")
        End If

        ' We are buffering up all input in this method until it matches the pattern returned by the command
        Do While _NetworkBuffer <> ""
            ' Starts from the normal terminator each pass; the XML branch below may replace it for
            ' this one message only.
            Dim terminator As String = _MessageTerminator
            Dim handlingXMLMessageTerminator As Boolean = False

            ' Only the first matching prefix is used. ParseLine is given the buffer and "," and
            ' fills gtPosn; the XML is taken from the character after that 1-based position.
            ' Anything short of a usable position or XML text drops back to the normal terminator.
            If SpecialHandlingXMLPrefixes.Count > 0 Then
                For Each prefix In SpecialHandlingXMLPrefixes
                    If _NetworkBuffer.StartsWith(prefix) Then
                        Dim gtPosn As Integer = 0
                        ParseLine(_NetworkBuffer, 0, ",", gtPosn, True, True)
                        If gtPosn <= 0 Then
                            Exit For
                        End If

                        ' Mid is 1-based, so this takes everything after position gtPosn with
                        ' surrounding spaces trimmed.
                        Dim xml As String = Mid(_NetworkBuffer, gtPosn + 1).Trim()

                        ' For strings this is true only for an empty result, meaning nothing
                        ' follows the delimiter yet.
                        If xml <= "" Then
                            Exit For
                        End If

                        Dim nameEndSpace As Integer = InStr(xml, " ")
                        Dim nameEndGreaterthan As Integer = InStr(xml, ">")

                        ' With no '>' the tag name is not complete yet, so the whole method
                        ' returns and keeps the buffer as it is; any messages behind it wait for
                        ' the next data arrival.
                        If nameEndGreaterthan <= 0 Then
                            Exit Sub
                        End If

                        Dim nameEndPosn As Integer = nameEndGreaterthan

                        ' The tag name ends at whichever comes first, a space before attributes or
                        ' the closing '>'.
                        If (nameEndSpace > 0) And (nameEndSpace < nameEndGreaterthan) Then
                            nameEndPosn = nameEndSpace
                        End If

                        ' For xml "<Status id=1>..." the space is at 8 and '>' at 13, so
                        ' nameEndPosn is 8 and Mid(xml, 2, 6) gives "Status", making the
                        ' terminator "</Status>" followed by the message terminator.
                        Dim tagName As String = Mid(xml, 2, nameEndPosn - 2)

                        terminator = "</" & tagName & ">" & _MessageTerminator
                        handlingXMLMessageTerminator = True
                        Exit For
                    End If
                Next
            End If

            Dim newCommand As String = ""

            ' With no terminator there is no way to find message ends, so the whole buffer becomes
            ' one message and is cleared.
            If String.IsNullOrEmpty(terminator) Then
                ' No terminator
                newCommand = _NetworkBuffer
                _NetworkBuffer = ""
                RaiseEvent MessageReceived(Me, New MessageEventArgs(newCommand))
                Exit Sub
            End If


            ' The ignore-case search lets an XML closing tag match whatever case the server used.
            Dim messageTerminatorPosition As Integer = _NetworkBuffer.IndexOf(terminator, StringComparison.OrdinalIgnoreCase)
            ' No complete message yet; the remaining text stays buffered until the next read
            ' appends to it.
            If messageTerminatorPosition < 0 Then
                Exit Do
            End If
            ' XML messages keep their closing tag and drop only the trailing message terminator.
            ' With "</A>" plus a one-character terminator, the length is position + 5 - 1, which
            ' ends just after "</A>".
            If handlingXMLMessageTerminator Then
                newCommand = _NetworkBuffer.Substring(0, messageTerminatorPosition + terminator.Length - _MessageTerminator.Length)
            Else
                newCommand = _NetworkBuffer.Substring(0, messageTerminatorPosition)
            End If

            ' Removes the message and its terminator; any following text is looked at on the next
            ' pass of the loop.
            _NetworkBuffer = _NetworkBuffer.Substring(messageTerminatorPosition + terminator.Length)

            ' The command word is the text before the first space; the rest is treated as its
            ' data.
            Dim firstSpace As Integer = newCommand.IndexOf(" "c)
            If firstSpace < 0 Then
                firstSpace = Len(newCommand) 'no white space, string is all command, no data. should be "OK"
            End If


            'ignore any negative acknowledge (-SNDACK) commands
            If newCommand.StartsWith("-") Then
                ' The request failed
                'ignore this message, it is automatically generated by the core
                'but otherwise has no meaning

            Else
                ' The command word is upper-cased, so "+connected" is matched as well, and its
                ' data becomes ServerInformation before ServerInformationRecieved fires.
                Dim commandName As String = newCommand.Substring(0, firstSpace).ToUpper()
                If commandName = "+CONNECTED"
                    ' A bare "+CONNECTED" with no space leaves firstSpace at the end of the
                    ' string, so ServerInformation becomes empty.
                    ServerInformation = If(firstSpace < newCommand.Length, newCommand.Substring(firstSpace + 1), "")
                    RaiseEvent ServerInformationRecieved(Me, Nothing)
                End If
                ' Every message not starting with "-" is raised here, including +CONNECTED and the
                ' empty string produced by two terminators in a row.
                RaiseEvent MessageReceived(Me, New MessageEventArgs(newCommand))
            End If

        Loop


    End Sub

    ''' <summary>
    ''' Raised when a connect or read fails with an error that is not retried.
    ''' </summary>
    Public Event ConnectionException As Action(Of TCPConnection, SocketException)

    ''' <summary>
    ''' Decides if the socket is really connected by looking up the machine-wide table of active TCP
    ''' connections for one whose local and remote endpoints both match this client. Only an entry
    ''' in the Established state counts; no entry or any exception in the query gives False, the
    ''' latter also reported through BRDebug.
    ''' </summary>
    Friend Function CheckSocketConnected() As Boolean
        BRDebug.EnterMethod2(DebugMode)
        If _TcpClient Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        Else
            Try
                Dim currentConnection As System.Net.NetworkInformation.TcpConnectionInformation() _
                    = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Where(Function(x) x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) AndAlso x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray()

                If Not currentConnection Is Nothing AndAlso currentConnection.Length > 0 Then
                    ' Only the first matching entry is checked; both endpoints together should
                    ' identify at most one live connection.
                    If currentConnection.First.State = System.Net.NetworkInformation.TcpState.Established Then
                        BRDebug.ExitMethod2(DebugMode, "Connection Established")
                        Return True
                    Else
                        BRDebug.ExitMethod2(DebugMode, "Connection not established")
                        Return False
                    End If
                Else
                    BRDebug.ExitMethod2(DebugMode, "Could not find connection")
                    Return False
                End If
            Catch ex As Exception
                BRDebug.ReportError("querying the connection list ", ex, True)
                BRDebug.ExitMethod2(DebugMode, "exception querying connection list")
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Fires before we disconnect from the network
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopConnection()
        ' Disconnecting is raised on every call, even when nothing was started. Cancelling stops
        ' the reconnect loop in StartConnectionAsync, and CloseNetConnection then closes the
        ' socket under any pending read.
        BRDebug.EnterMethod2(DebugMode.Normal)
        Dim statusInfo As New Dictionary(Of String, String)

        statusInfo.Add("status", ToInvariantString(_Status))

        RaiseEvent Disconnecting(Me, Nothing)

        If _CancelationTokenSource IsNot Nothing Then
            ' Passing False lets every registered cancellation callback run before any exception
            ' from them is thrown.
            Me._CancelationTokenSource.Cancel(False)
            CloseNetConnection()
        End If


        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Set for the duration of CloseNetConnection so a handler of its change events, or a failing
    ''' read, that calls back into it returns at once instead of closing twice.
    ''' </summary>
    Private _CloseInProgress As Boolean

    Private Sub CloseNetConnection()

        BRDebug.EnterMethod2(DebugMode.Normal)
        If _CloseInProgress Then
            BRDebug.ExitMethod2(DebugMode.Normal, "Already closing")
            Exit Sub
        End If
        _CloseInProgress = True

        ' Taken before Status is reset, so Disconnected fires only for a connection that reached
        ' Connected, not for a failed connect attempt.
        Dim wasConnected As Boolean = (_Status >= StatusEnum.Connected)

        Dim tcp As System.Net.Sockets.TcpClient

        If _TcpClient IsNot Nothing Then 'sometimes we have been trying to connect when we get called and closed before
            tcp = _TcpClient

            ' Only a connected client is shut down and disposed; an unconnected one is simply
            ' dropped. Errors from either step are ignored so teardown always reaches the state
            ' reset below.
            If tcp.Connected Then
                Try
                    tcp.Client.Shutdown(Net.Sockets.SocketShutdown.Both)
                    tcp.Client.Close()
                Catch ex As Exception
                End Try

                Try
                    tcp.Dispose()
                Catch ex As Exception
                End Try
            End If

            If tcp Is _TcpClient Then
                _TcpClient = Nothing
            End If

        End If

        ' Clearing buffer and server information and setting Disconnected also ends the read loop,
        ' whose condition needs Status >= Connected.
        _NetworkBuffer = ""

        ServerInformation = ""
        Status = StatusEnum.Disconnected

        ' Cleared before Disconnected is raised so a handler of that event can start or stop the
        ' connection again.
        _CloseInProgress = False

        If wasConnected Then
            RaiseEvent Disconnected(Me, Nothing)
        End If


        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Sends a message followed by the message terminator, waiting until it has been written
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="silentMode"></param>
    ''' <returns>True when the message was sent</returns>
    ''' <remarks></remarks>
    Public Function SendMessage(ByVal message As String, ByVal silentMode As Boolean) As Boolean

        BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")

        If Me._TcpClient Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        If Me._Status < StatusEnum.Connected Then
            BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        ' Encoding.Default is also used to decode received bytes, so both directions use the same
        ' text encoding.
        Dim bytesToSend As Byte() = System.Text.Encoding.Default.GetBytes(message & Me.MessageTerminator)

        Try

            Dim stream As Sockets.NetworkStream = Me._TcpClient.GetStream()

            If stream Is Nothing Then
                BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If

            stream.Write(bytesToSend, 0, bytesToSend.Length)
            stream.Flush()

            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            BRDebug.ExitMethod2(DebugMode, "")

            Return True

        Catch ex As IO.IOException
            BRDebug.ReportError($"IOException ", ex, True)
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As ObjectDisposedException
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As Exception
            BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts a connection. Does not return until connected or we give up.
    ''' checks for connect instead of raising an event
    ''' </summary>
    ''' <param name="computerAddress"></param>
    ''' <param name="computerPort"></param>
    ''' <remarks></remarks>
    Async Sub StartConnectionAsync(ByVal computerAddress As String, ByVal computerPort As Int32, silentMode As Boolean)
        BRDebug.EnterMethod2(DebugMode, $"computerAddress:{computerAddress},computerPort:{computerPort}")

        Dim param As New Dictionary(Of String, String)
        param.Add("computerAddress", computerAddress)
        param.Add("computerPort", ToInvariantString(computerPort))

        ' An Integer compared with Nothing means 0, so an empty address or port 0 ends the call
        ' without connecting.
        If computerAddress = "" Or computerPort = Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No address/port")
            Exit Sub
        End If

        If Not (_TcpClient Is Nothing) Then
            Dim tcp = _TcpClient
            ' A repeat request for the current target is ignored while it is established and
            ' Connected; otherwise that old connection is stopped before connecting again.
            If (computerAddress = _RemoteComputerAddress) And (computerPort = _RemoteComputerPort) Then
                If CheckSocketConnected() AndAlso _Status = StatusEnum.Connected Then
                    BRDebug.ExitMethod2(DebugMode, "Already connecting/connected")
                    Return
                End If
                StopConnection()
            End If
        End If

        'Should clear down any previous connection ready for this one.
        Me._RemoteComputerAddress = computerAddress
        Me._RemoteComputerPort = computerPort

        Dim anyConnections As Boolean = False

        ' A fresh source per start, so cancelling it in StopConnection affects only this run.
        Me._CancelationTokenSource = New CancellationTokenSource

        ' Each pass connects and then reads until that connection ends, so a server that closes
        ' the connection is reconnected to until cancellation is requested. A failed connect
        ' leaves the whole method at once.
        Do

            'calls to input output are made withinthe donetworklooop function
            'call in a loop until we fail to connect ond do, meaning we have completed the available connection.
            'donetworkloop indicates we have completed a connection
            If Await DoConnectAsync(_CancelationTokenSource.Token, silentMode) = False Then
                BRDebug.ExitMethod2(DebugMode, "Failed to connect, Result:False")
                Exit Sub
            End If

            anyConnections = True

            Await DoNetworkLoopAsync(_CancelationTokenSource.Token)


            If _CancelationTokenSource.IsCancellationRequested Then
                Exit Do
            End If

        Loop

        ' Closes anything still open after cancellation, so the final state is Disconnected.
        If Status >= StatusEnum.Connected Then
            CloseNetConnection()
        End If
        BRDebug.ExitMethod2(DebugMode, $"Was connected at least once, Result:{anyConnections}")
        Exit Sub

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="ct"></param>
    ''' <returns></returns>
    Private Async Function DoConnectAsync(ct As System.Threading.CancellationToken, ByVal silentMode As Boolean) As Task(Of Boolean)

        ' Reuses a connection the OS still reports as established; otherwise it builds a new
        ' IPv4-only client with Nagle buffering turned off so short messages go out immediately.
        BRDebug.EnterMethod2(DebugMode.Normal)


        If CheckSocketConnected() Then
            BRDebug.ExitMethod2(DebugMode, "Already Connected")
            Return True
        End If

        Me._NetworkBuffer = ""
        Me._TcpClient = New Sockets.TcpClient(AddressFamily.InterNetwork)
        Me._TcpClient.NoDelay = True
        Status = StatusEnum.Connecting

        ' Keeps trying on the same client until Status reaches Connected or the token is
        ' cancelled; there is no delay between retries.
        While Not ((Status >= StatusEnum.Connected) Or ct.IsCancellationRequested)

            RaiseEvent Connecting(Me, Nothing)

            Dim msg As String
            Try
                msg = $"Connecting to {_RemoteComputerAddress}:{_RemoteComputerPort}"
                BRDebug.Append(msg)

                ' Passing the address as a string lets the client resolve a host name as well as a
                ' literal IP address.
                Await Me._TcpClient.ConnectAsync(Me._RemoteComputerAddress, Me._RemoteComputerPort)

                msg = "TcpClient.ConnectAsync request has completed"
                BRDebug.Append(msg)

                Status = StatusEnum.Connected

                RaiseEvent Connected(Me, Nothing)

            Catch ex As SocketException
                ' The listed native error codes lead to another attempt; every other
                ' SocketException closes the client, raises ConnectionException, is reported and
                ' returns False.
                Select Case ex.NativeErrorCode
                    Case 10053, 10054, 10060, 10061, 11001, 11002, 11004
                        ' Try the connection again

                    Case Else
                        msg = "Failed to connect (socketException) " & ex.NativeErrorCode.ToString
                        BRDebug.Append(msg)
                        CloseNetConnection()
                        RaiseEvent ConnectionException(Me, ex)
                        BRDebug.ReportError($"connecting to a TCP Socket on '{_RemoteComputerAddress}:{_RemoteComputerPort}' (Error {ex.NativeErrorCode})", ex, silentMode)
                        BRDebug.ExitMethod2(DebugMode, "Failed with Socket Exception")
                        Return False
                End Select
            Catch ex As Exception
                msg = "Failed to connect (generalException) " & ex.ToString
                BRDebug.Append(msg)
                CloseNetConnection()
                ' Handlers get Nothing for an error that is not a SocketException.
                RaiseEvent ConnectionException(Me, TryCast(ex, SocketException))
                BRDebug.ReportError($"(general exception) connecting to '{_RemoteComputerAddress}:{_RemoteComputerPort}'", ex, silentMode)
                BRDebug.ExitMethod2(DebugMode, "Failed with General Exception")
                Return False
            End Try

        End While

        BRDebug.ExitMethod2(DebugMode, "Status: " & CInt(_Status))
        ' False when cancellation ended the retries before a connection was made.
        Return (_Status >= (StatusEnum.Connected))
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns>True on end of connection, false on error</returns>
    ''' <remarks></remarks>
    Private Async Function DoNetworkLoopAsync(ct As System.Threading.CancellationToken) As Task(Of Boolean)

        ' Reads until cancellation, loss of the client or Status falling below Connected. The
        ' result is True when the connection ended by zero-byte read, disposal or those
        ' conditions, and False on an error or when no usable stream could be got.
        BRDebug.EnterMethod2(DebugMode)

        If Me._TcpClient Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        Dim connected As Boolean = Me.CheckSocketConnected()

        If Not connected Then
            BRDebug.ExitMethod2(DebugMode, "CheckSocketConnected returned false")
            Return False     ' We have lost connection and must re-establish
        End If

        Dim ns As NetworkStream
        Try
            ns = Me._TcpClient.GetStream()
            If ns Is Nothing Then
                BRDebug.ExitMethod2(DebugMode, "Couldn't get stream")
                Return False
            End If
        Catch ex As Exception
            Dim msg As String = "Failed to get the network data stream (generalException) " & ex.ToString
            BRDebug.Append(msg)
            CloseNetConnection()

            BRDebug.ReportError($"(general exception) while reading the stream for the connection to '{_RemoteComputerAddress}:{_RemoteComputerPort}' ", ex, True)
            BRDebug.ExitMethod2(DebugMode, "General exception getting stream")
            Return False

        End Try

        Dim bytes() As Byte
        Dim numberOfBytesRead As Integer
        Dim rawInputAsString As String

        While (Not (ct.IsCancellationRequested) AndAlso (Not Me._TcpClient Is Nothing) AndAlso (Me._Status >= StatusEnum.Connected))

            Try
                ' A buffer the size of the client's receive buffer is allocated for each read.
                ReDim bytes(Me._TcpClient.ReceiveBufferSize - 1)

                'Does ReadAsync return when there's no bytes left?, modifief ReadAsync to Take method below to return numberOfBytesRead
                numberOfBytesRead = Await ns.ReadAsync(bytes, 0, bytes.Length, ct)

                ' Only the bytes actually read are copied out, so RawBytesRecieved handlers get an
                ' array of exactly that length.
                If numberOfBytesRead > 0 Then
                    Dim bytesReversed = (From b In bytes Take numberOfBytesRead).ToArray

                    RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs With {.Bytes = bytesReversed})

                    ' Each chunk is decoded on its own and passed on as raw text before being
                    ' buffered and split into messages.
                    rawInputAsString = System.Text.Encoding.Default.GetString(bytesReversed)
                    RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(rawInputAsString))
                    AddToNetworkBuffer(rawInputAsString)
                Else
                    Dim msg As String
                    msg = "Read zero bytes from network stream - server terminated connection?"
                    BRDebug.Append(msg)
                    CloseNetConnection()
                    Exit While
                End If

            Catch ex As ObjectDisposedException
                Me._NetworkBuffer = ""      'reset the string incase this has invalid data
                BRDebug.ExitMethod2(DebugMode, "ObjectDisposed exception (client termination?)")
                Return True
            Catch ex As SocketException
                Dim msg As String = "Failed to read data from stream (socketException) " & ex.NativeErrorCode.ToString
                BRDebug.Append(msg)
                CloseNetConnection()
                ' Every socket error closes the connection; only codes outside the listed set are
                ' also reported.
                Select Case ex.NativeErrorCode
                    Case 10053, 10054, 10060, 10061, 11001, 11002, 11004
                        ' Reset happens on kill from inside after connection ESOCKRESET for iterate
                    Case Else
                        BRDebug.ReportError($"while a TCP Socket was connected to '{_RemoteComputerAddress}:{_RemoteComputerPort}' (Error {ex.NativeErrorCode})", ex, True)
                End Select
                BRDebug.ExitMethod2(DebugMode, $"Socket Exception {ex.NativeErrorCode.ToString}")
                Return False
            Catch ex As Exception
                Dim msg As String = "Failed to read data from stream (generalException) " & ex.ToString
                BRDebug.Append(msg)
                CloseNetConnection()
                BRDebug.ReportError($"(general exception) while connected to '{_RemoteComputerAddress}:{_RemoteComputerPort}' ", ex, True)
                BRDebug.ExitMethod2(DebugMode, "General exception")
                Return False
            End Try

        End While
        BRDebug.ExitMethod(DebugMode, $"Success, Status:{_Status.ToString}")

        Return True
    End Function

    ''' <summary>
    ''' Same checks, encoding and events as SendMessage, but the write and flush are awaited and can
    ''' be cancelled with ct. MessageSent fires only after the flush completes, and a cancelled send
    ''' is reported silently and returns False.
    ''' </summary>
    Public Async Function SendMessageAsync(ByVal message As String, ByVal silentMode As Boolean, ct As CancellationToken) As Task(Of Boolean)

        BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")

        If Me._TcpClient Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No TCPClient")
            Return False
        End If

        If Me._Status < StatusEnum.Connected Then
            BRDebug.ExitMethod2(DebugMode, "Not connected")
            Return False
        End If

        Dim bytesToSend As Byte() = System.Text.Encoding.Default.GetBytes(message & Me.MessageTerminator)

        Try

            Dim stream As Sockets.NetworkStream = Me._TcpClient.GetStream()

            If stream Is Nothing Then
                BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
                Return False
            End If

            Await stream.WriteAsync(bytesToSend, 0, bytesToSend.Length, ct)
            Await stream.FlushAsync(ct)

            RaiseEvent MessageSent(Me, New MessageEventArgs(message))

            BRDebug.ExitMethod2(DebugMode, "")

            Return True

        Catch ex As TaskCanceledException
            BRDebug.ReportError($"message Send was cancelled '{message}'", ex, True)

            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As IO.IOException
            BRDebug.ReportError($"IOException ", ex, True)
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As ObjectDisposedException
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        Catch ex As Exception
            BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
            BRDebug.ExitMethod2(DebugMode, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only the trace level is set; Status starts at its default of Disconnected and no connection
    ''' is made until StartConnectionAsync.
    ''' </summary>
    Public Sub New(debug As DebugMode)
        Me.DebugMode = debug
    End Sub

    ''' <summary>
    ''' Values rise with progress, and the class relies on that order in comparisons such as Status
    ''' &gt;= Connected.
    ''' </summary>
    Public Enum StatusEnum
        Disconnected = 0
        Connecting
        Connected
    End Enum

    ''' <summary>
    ''' Shows the message text in the debugger in place of the type name.
    ''' </summary>
    <DebuggerDisplay("{MessageText}")>
    Public NotInheritable Class MessageEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' For received messages this excludes the terminator, except XML-prefixed messages which
        ''' keep their closing tag; for sent messages it is the text before the terminator was
        ''' appended.
        ''' </summary>
        Public MessageText As String

        Public Sub New(ByVal messageText As String)
            Me.MessageText = messageText
        End Sub

    End Class

    ''' <summary>
    ''' Bytes holds only the bytes from a single read, never the whole receive buffer.
    ''' </summary>
    Public Class BytesReceivedEventArgs
        Inherits EventArgs
        Public Bytes As Byte()
    End Class

End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Listens for TCP clients on a port of every address. Each client is sent the welcome message
''' and then each line it sends (ended by CR, LF or both) is handed on through MessagesReceived,
''' the lines of one read together. A client that sends nothing for ConnectionTimeout is
''' disconnected.
''' </summary>
Public Class TCPListenerHost

    Public Enum StatusEnum
        NotStarted
        Listening
    End Enum

    Public Class ClientConnectedEventArgs
        Inherits EventArgs

        Public Sub New(client As TcpClient)
            Me.Client = client
        End Sub

        Public ReadOnly Property Client As TcpClient
    End Class

    Public Class MessagesReceivedEventArgs
        Inherits EventArgs

        Public Sub New(client As TcpClient, messages As List(Of String))
            Me.Client = client
            Me.Messages = messages
        End Sub

        Public ReadOnly Property Client As TcpClient
        Public ReadOnly Property Messages As List(Of String)
    End Class

    Public Event ClientConnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
    Public Event ClientDisconnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
    Public Event MessagesReceived(sender As TCPListenerHost, e As MessagesReceivedEventArgs)

    Private ReadOnly _Port As Integer
    Private _Listener As TcpListener

    Public Sub New(port As Integer)
        _Port = port
    End Sub

    ''' <summary>
    ''' How long a client may stay silent; infinite (-1 ms) by default.
    ''' </summary>
    Public Property ConnectionTimeout As TimeSpan = Threading.Timeout.InfiniteTimeSpan

    ''' <summary>
    ''' The line sent to each client as it connects; none when empty.
    ''' </summary>
    Public Property WelcomeMessage As String = ""

    Public ReadOnly Property Status As StatusEnum
        Get
            Return If(_Listener Is Nothing, StatusEnum.NotStarted, StatusEnum.Listening)
        End Get
    End Property

    ''' <summary>
    ''' Starts listening; the clients are served in the background.
    ''' </summary>
    Public Sub Startup()
        EnterMethod2(CommonShared.DebugMode, $"port {_Port}")
        _Listener = New TcpListener(IPAddress.Any, _Port)
        _Listener.Start()
        AcceptClientsAsync(_Listener)
        ExitMethod2(CommonShared.DebugMode)
    End Sub

    ''' <summary>
    ''' Stops listening. Clients already connected are served until they disconnect.
    ''' </summary>
    Public Sub Shutdown()
        _Listener?.Stop()
        _Listener = Nothing
    End Sub

    Private Async Sub AcceptClientsAsync(listener As TcpListener)
        Do
            Dim client As TcpClient
            Try
                client = Await listener.AcceptTcpClientAsync()
            Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is InvalidOperationException
                Exit Do
            End Try
            ServeClientAsync(client)
        Loop
    End Sub

    Private Async Sub ServeClientAsync(client As TcpClient)
        Dim e As New ClientConnectedEventArgs(client)
        RaiseEvent ClientConnected(Me, e)
        Try
            Dim stream As NetworkStream = client.GetStream()
            If WelcomeMessage > "" Then Await SendMessageAsync(stream, WelcomeMessage)
            Dim buffer(4095) As Byte
            Dim pending As String = ""
            Do
                Dim read As Task(Of Integer) = stream.ReadAsync(buffer, 0, buffer.Length)
                If Await Task.WhenAny(read, Task.Delay(ConnectionTimeout)) IsNot read Then Exit Do
                Dim count As Integer = Await read
                If count = 0 Then Exit Do
                Dim lines As String() = (pending & Encoding.UTF8.GetString(buffer, 0, count)).Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                pending = lines.Last()
                Dim messages As List(Of String) = lines.Take(lines.Length - 1).Where(Function(l) l > "").ToList()
                If messages.Count > 0 Then RaiseEvent MessagesReceived(Me, New MessagesReceivedEventArgs(client, messages))
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            AppendException(CommonShared.DebugMode, ex)
        Finally
            client.Close()
            RaiseEvent ClientDisconnected(Me, e)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the text to a client as one line.
    ''' </summary>
    Public Async Function SendMessageAsync(stream As NetworkStream, text As String) As Task
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text & vbCrLf)
        Await stream.WriteAsync(bytes, 0, bytes.Length)
    End Function

End Class

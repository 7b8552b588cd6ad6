' Sends one text message over a new TCP connection and blocks the caller until the outcome is
' known or a timeout passes. SendMessage stores the message, resets the shared wait handle and
' result, then starts connecting, and the connection's event handlers send the message and set the
' handle. Each call then stops the connection.
Imports System.Net.Sockets
Imports System.Threading

Public Class TCPConnectionMessageSender

  Private WithEvents _TcpConnection As TCPConnection
  Private _Message As String
  Private _SilentMode As Boolean
  Private ReadOnly _SendMessageCompleted As New ManualResetEventSlim(False)
  Private _SendResult As Boolean

  Public ReadOnly Property TcpConnection As TCPConnection
    Get
      Return _TcpConnection
    End Get
  End Property

  Private Sub _TcpConnection_ConnectionException(sender As TCPConnection, exception As SocketException) Handles _TcpConnection.ConnectionException
    _SendMessageCompleted.Set()
  End Sub

  Private Sub _TcpConnection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Disconnected
    _SendMessageCompleted.Set()
  End Sub

  Private Sub _TcpConnection_MessageSent(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageSent
    _SendResult = True
    _SendMessageCompleted.Set()
  End Sub

  Private Sub New()
  End Sub
  Public Sub New(debugMode As DebugMode)
    _TcpConnection = New TCPConnection(debugMode)
  End Sub

  Public Function SendMessage(ipAddress As String, ipPort As Integer, message As String, timeout As TimeSpan, silentMode As Boolean) As Boolean
    _Message = message
    _SilentMode = silentMode
    ' Reset before connecting so that a signal left over from an earlier call cannot end this wait
    ' early.
    _SendMessageCompleted.Reset()
    _SendResult = False
    _TcpConnection.StartConnectionAsync(ipAddress, ipPort, silentMode)
    ' Returns on a signal or when the timeout runs out. On a timeout, _SendResult is still False,
    ' so the call reports failure.
    _SendMessageCompleted.Wait(timeout)
    If _TcpConnection IsNot Nothing Then
      _TcpConnection.StopConnection()
    End If
    Return _SendResult
  End Function

  Public Sub Shutdown()
    If _TcpConnection IsNot Nothing Then
      _TcpConnection.StopConnection()
      _TcpConnection = Nothing
    End If
    _SendMessageCompleted.Set()
  End Sub

  Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
    Await Task.Delay(10)
    ' Once connected, an empty or Nothing message counts as success. Otherwise only MessageSent
    ' sets True, while a failed send signals False straight away.
    If _Message > "" Then
      If Not Await _TcpConnection.SendMessageAsync(_Message, _SilentMode, Nothing) Then
        _SendResult = False
        _SendMessageCompleted.Set()
      End If
    Else
      _SendResult = True
      _SendMessageCompleted.Set()
    End If
  End Sub

End Class

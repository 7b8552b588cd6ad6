' Stands in for Microsoft SQL Server: accepts the TCP connections of SqlClient on 127.0.0.1.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Listens on 127.0.0.1 and runs one <see cref="TdsSession"/> per connection, each on its own thread.
''' </summary>
Friend Class TdsServer

    Private ReadOnly _Listener As TcpListener
    Private ReadOnly _Catalogue As Catalogue
    Private _NextSpid As Integer = 50

    Public Sub New(port As Integer, catalogue As Catalogue)
        _Listener = New TcpListener(IPAddress.Loopback, port)
        _Catalogue = catalogue
    End Sub

    ''' <summary>Starts listening, and accepts connections on a background thread.</summary>
    Public Sub Start()
        _Listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "accept"}
        acceptThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient = _Listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New TdsSession(client, New TSqlSession(_Catalogue), Interlocked.Increment(_NextSpid))
            Dim sessionThread As New Thread(AddressOf session.Run) With {.IsBackground = True}
            sessionThread.Start()
        Loop
    End Sub

End Class

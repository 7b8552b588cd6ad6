' Stand-in for the licence server, which can't be had here: both its parts, the authentication
' server (licence activation and reauthentication) and a site's licence server (site licences lent,
' refreshed and given back). An HTTP server on 127.0.0.1 that answers every request, whatever its
' path, method or body, with a refusal (HTTP 200):
'   <LicenseResponse result="Refused"><Message>...</Message></LicenseResponse>
' in the protocol of GaldeLio.LicensingCore5's LicenseServerClient (a POST of
' <LicenseRequest service="Authentication|SiteLicense" action="...">). It grants nothing, and it
' keeps the requests it was sent for the tests to look at.

Imports System.Collections.Concurrent
Imports System.Text

Public Class LicenseServerStandIn
    Implements IDisposable

    Public Const REFUSAL_MESSAGE As String = "The licence server stand-in refuses every request."

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Requests As New ConcurrentQueue(Of XElement)

    Public Sub New(port As Integer)
        Me.Port = port
        Me.Url = $"http://127.0.0.1:{port}/"
    End Sub

    Public ReadOnly Property Port As Integer
    ''' <summary>
    ''' The server's address, with a trailing slash; every path on it is answered the same.
    ''' </summary>
    Public ReadOnly Property Url As String

    ''' <summary>
    ''' The requests received so far, in order; a body that is not XML is kept as &lt;Unreadable/&gt;.
    ''' </summary>
    Public ReadOnly Property Requests As XElement()
        Get
            Return _Requests.ToArray()
        End Get
    End Property

    Public Sub Start()
        _Listener.Prefixes.Add(Me.Url)
        _Listener.Start()
        Task.Run(AddressOf ListenAsync)
    End Sub

    Private Async Function ListenAsync() As Task
        Do While _Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await _Listener.GetContextAsync()
            Catch ex As Exception When Not _Listener.IsListening
                Exit Do
            End Try
            Dim unused As Task = Task.Run(Sub() Refuse(context))
        Loop
    End Function

    Private Sub Refuse(context As HttpListenerContext)
        Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim request As XElement
            Try
                request = XElement.Parse(body)
            Catch ex As Exception
                request = New XElement("Unreadable", New XAttribute("path", context.Request.Url.AbsolutePath))
            End Try
            _Requests.Enqueue(request)
            Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath}: {request.Attribute("service")?.Value} {request.Attribute("action")?.Value} refused")

            Dim answer As New XElement("LicenseResponse", New XAttribute("result", "Refused"), New XElement("Message", REFUSAL_MESSAGE))
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer.ToString())
            context.Response.StatusCode = 200
            context.Response.ContentType = "application/xml; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
            Console.Error.WriteLine($"Licence server stand-in: {ex.Message}")
            context.Response.Abort()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Listener.IsListening Then _Listener.Stop()
        _Listener.Close()
    End Sub

End Class

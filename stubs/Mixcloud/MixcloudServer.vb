' Stand-in for Mixcloud's web API and OAuth sign-in, which can't be had here: an HTTP server on
' 127.0.0.1 for one account. It signs the user in at once (no sign-in page), issues codes and
' access tokens, answers /me for the tokens it issued, and stores each upload (its fields and
' files) in a folder under <data folder>/uploads.

Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

''' <summary>
''' Start opens the listener, and a loop hands each request to HandleAsync on the thread pool;
''' HandleAsync routes by method and path, and every answer is JSON except the authorize redirect. A
''' code from /oauth/authorize can be exchanged only once at /oauth/access_token. Tokens from that
''' exchange or from IssueToken are never removed, and they open /me and /upload. Each upload picks
''' an unused folder under a lock.
''' </summary>
Public Class MixcloudServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Codes As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly _Tokens As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly _UploadLock As New Object

    Public Sub New(port As Integer, dataFolder As String, accountName As String, userName As String)
        Me.Url = $"http://127.0.0.1:{port}"
        Me.UploadsFolder = Path.Combine(Path.GetFullPath(dataFolder), "uploads")
        Me.AccountName = accountName
        Me.UserName = userName
    End Sub

    ''' <summary>
    ''' The server's address, without a trailing slash: both Mixcloud hosts are served here.
    ''' </summary>
    Public ReadOnly Property Url As String
    Public ReadOnly Property UploadsFolder As String
    Public ReadOnly Property AccountName As String
    Public ReadOnly Property UserName As String

    Public Sub Start()
        Directory.CreateDirectory(Me.UploadsFolder)
        _Listener.Prefixes.Add(Me.Url & "/")
        _Listener.Start()
        Task.Run(AddressOf ListenAsync)
    End Sub

    ''' <summary>
    ''' Issues a new access token for the account, as a completed sign-in does.
    ''' </summary>
    Public Function IssueToken() As String
        Dim token As String = Guid.NewGuid.ToString("N")
        _Tokens(token) = True
        Return token
    End Function

    Private Async Function ListenAsync() As Task
        Do While _Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await _Listener.GetContextAsync()
            Catch ex As Exception When Not _Listener.IsListening
                Exit Do
            End Try
            Dim unused As Task = Task.Run(Function() HandleAsync(context))
        Loop
    End Function

    Private Async Function HandleAsync(context As HttpListenerContext) As Task
        Dim request As HttpListenerRequest = context.Request
        Dim path As String = request.Url.AbsolutePath.TrimEnd("/"c)
        Dim query As Specialized.NameValueCollection = request.QueryString
        Dim status As Integer = 200
        Dim body As JObject

        Try
            If request.HttpMethod = "GET" AndAlso path = "/oauth/authorize" Then
                If String.IsNullOrEmpty(query("client_id")) OrElse String.IsNullOrEmpty(query("redirect_uri")) Then
                    status = 400
                    body = ErrorBody("OAuthException", "client_id and redirect_uri are required.")
                Else
                    ' The stand-in signs the user in at once and redirects with a new code.
                    Dim code As String = Guid.NewGuid.ToString("N")
                    _Codes(code) = True
                    Dim redirect As String = query("redirect_uri")
                    context.Response.Redirect(redirect & If(redirect.Contains("?"), "&", "?") & "code=" & code)
                    context.Response.Close()
                    Return
                End If

            ElseIf request.HttpMethod = "GET" AndAlso path = "/oauth/access_token" Then
                Dim used As Boolean
                ' Only the code is checked here, and client_id, client_secret and redirect_uri are
                ' ignored, unlike Mixcloud, which needs them with the code.
                If Not String.IsNullOrEmpty(query("code")) AndAlso _Codes.TryRemove(query("code"), used) Then
                    body = New JObject(New JProperty("access_token", IssueToken()))
                Else
                    status = 400
                    body = ErrorBody("OAuthException", "Invalid or used authorisation code.")
                End If

            ElseIf Not IsTokenValid(query("access_token")) AndAlso (path = "/me" OrElse path = "/upload") Then
                status = 401
                body = ErrorBody("OAuthException", "Invalid access token")

            ElseIf request.HttpMethod = "GET" AndAlso path = "/me" Then
                ' This stub gives only these four fields, where Mixcloud's /me carries more, such
                ' as pictures.
                body = New JObject(New JProperty("key", $"/{Me.UserName}/"), New JProperty("url", $"{Me.Url}/{Me.UserName}/"),
                                   New JProperty("name", Me.AccountName), New JProperty("username", Me.UserName))

            ElseIf request.HttpMethod = "POST" AndAlso path = "/upload" Then
                body = Await StoreUploadAsync(request)
                If body.ContainsKey("error") Then status = 400

            Else
                status = 404
                body = ErrorBody("NotFound", $"{request.HttpMethod} {path} is not served.")
            End If

        Catch ex As Exception
            status = 500
            body = ErrorBody("ServerError", ex.Message)
        End Try

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString())
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Function

    Private Function IsTokenValid(token As String) As Boolean
        Return Not String.IsNullOrEmpty(token) AndAlso _Tokens.ContainsKey(token)
    End Function

    Private Shared Function ErrorBody(type As String, message As String) As JObject
        Return New JObject(New JProperty("error", New JObject(New JProperty("type", type), New JProperty("message", message))))
    End Function

    ''' <summary>
    ''' Reads the multipart form and stores it in a new folder named after the upload: every
    ''' file part as a file named after its field, and fields.json with the text fields and the
    ''' files' own names. An upload needs a name and an mp3 part.
    ''' </summary>
    Private Async Function StoreUploadAsync(request As HttpListenerRequest) As Task(Of JObject)
        Dim content As New StreamContent(request.InputStream)
        content.Headers.ContentType = MediaTypeHeaderValue.Parse(request.ContentType)
        Dim form As MultipartMemoryStreamProvider = Await content.ReadAsMultipartAsync()

        Dim fields As New JObject
        Dim files As New Dictionary(Of String, Tuple(Of String, Byte()))
        For Each part As HttpContent In form.Contents
            Dim name As String = part.Headers.ContentDisposition.Name.Trim(""""c)
            Dim fileName As String = part.Headers.ContentDisposition.FileName
            If fileName Is Nothing Then
                fields(name) = Await part.ReadAsStringAsync()
            Else
                files(name) = Tuple.Create(fileName.Trim(""""c), Await part.ReadAsByteArrayAsync())
            End If
        Next

        If String.IsNullOrWhiteSpace(fields.Value(Of String)("name")) OrElse Not files.ContainsKey("mp3") Then
            Return ErrorBody("RequiredParameterMissing", "An upload needs a name and an mp3 file.")
        End If

        Dim slug As String = Text.RegularExpressions.Regex.Replace(fields.Value(Of String)("name").ToLowerInvariant, "[^a-z0-9]+", "-").Trim("-"c)
        If slug = "" Then slug = "upload"
        Dim folder As String
        SyncLock _UploadLock
            folder = Path.Combine(Me.UploadsFolder, slug)
            Dim number As Integer = 1
            Do While Directory.Exists(folder)
                number += 1
                folder = Path.Combine(Me.UploadsFolder, $"{slug}-{number}")
            Loop
            Directory.CreateDirectory(folder)
        End SyncLock

        For Each file In files
            IO.File.WriteAllBytes(Path.Combine(folder, file.Key), file.Value.Item2)
        Next
        Dim stored As New JObject(New JProperty("fields", fields),
                                  New JProperty("files", New JObject(files.Select(Function(f) New JProperty(f.Key, f.Value.Item1)))))
        IO.File.WriteAllText(Path.Combine(folder, "fields.json"), stored.ToString())

        Dim key As String = $"/{Me.UserName}/{Path.GetFileName(folder)}/"
        Return New JObject(New JProperty("result", New JObject(New JProperty("success", True), New JProperty("key", key),
                                                               New JProperty("message", $"Uploaded {fields.Value(Of String)("name")}"))))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Listener.IsListening Then _Listener.Stop()
        _Listener.Close()
    End Sub

End Class

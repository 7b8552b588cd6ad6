' Stand-in for Mixcloud's web API (see MixcloudServer.vb): the command line that runs it.
'   mono Mixcloud.exe [--port 8650] [--data mixcloud-data] [--name "Test Station"] [--user teststation]

Public Module Program

    Public Sub Main(args As String())
        Dim options As New Dictionary(Of String, String) From {
            {"--port", "8650"}, {"--data", "mixcloud-data"}, {"--name", "Test Station"}, {"--user", "teststation"}}
        For index As Integer = 0 To args.Length - 2 Step 2
            options(args(index)) = args(index + 1)
        Next

        Dim server As New MixcloudServer(CInt(options("--port")), options("--data"), options("--name"), options("--user"))
        server.Start()
        Console.WriteLine($"Mixcloud stand-in on {server.Url} for '{server.AccountName}', uploads in {server.UploadsFolder}")
        Console.WriteLine($"Access token: {server.IssueToken()}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

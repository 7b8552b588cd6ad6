' Stand-in for the licence server (see LicenseServerStandIn.vb): the command line that runs it.
'   mono LicenseServer.exe [--port 8095]

Public Module Program

    Public Sub Main(args As String())
        Dim port As Integer = 8095
        For index As Integer = 0 To args.Length - 2
            If args(index) = "--port" Then port = CInt(args(index + 1))
        Next

        Dim server As New LicenseServerStandIn(port)
        server.Start()
        Console.WriteLine($"Licence server stand-in on {server.Url} (authentication: {server.Url}Authentication, site licences: 127.0.0.1:{port}); it refuses every request.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module

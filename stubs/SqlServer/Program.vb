' Stands in for Microsoft SQL Server: the program that listens on loopback for SqlClient connections.

''' <summary>
''' Starts the SQL Server stand-in: <c>SqlServerStandIn.exe &lt;port&gt; &lt;dataFolder&gt;</c>.
''' It listens on 127.0.0.1 until it is stopped; each database is one SQLite file in the data folder.
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 2 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe <port> <dataFolder>")
            Return 2
        End If

        Dim server As New TdsServer(port, New Catalogue(Path.GetFullPath(args(1))))
        server.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {Path.GetFullPath(args(1))}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module

Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' A media pack (a zip of item zips listed in its contents.csv) downloaded from a web server
''' (here on loopback), unpacked and read as DesktopAppShared.DownloadMediaPackAsync does.
''' </summary>
Public Class MediaPackTests

    ''' <summary>A pack holding contents.csv with these rows and one item zip, item1.zip.</summary>
    Private Shared Function NewPack(ParamArray rows As String()) As Byte()
        Using stream As New MemoryStream
            Using zip As New ZipArchive(stream, ZipArchiveMode.Create)
                Using w As New StreamWriter(zip.CreateEntry("contents.csv").Open())
                    ' The CSV starts with its header row, and each row follows on its own
                    ' CRLF-ended line.
                    w.Write(String.Join(vbCrLf, {"Filename,ItemType,IsSweeper"}.Concat(rows)) & vbCrLf)
                End Using
                Using w As New StreamWriter(zip.CreateEntry("items/item1.zip").Open())
                    ' The item zip holds only text, not a real archive.
                    w.Write("item")
                End Using
            End Using
            ' ToArray runs after the ZipArchive is disposed, because the archive's directory is
            ' written on dispose. ToArray still works on a closed MemoryStream.
            Return stream.ToArray
        End Using
    End Function

    ''' <summary>Serves the pack once on a free loopback port and downloads it.</summary>
    Private Shared Async Function DownloadAsync(pack As Byte(), progress As ProgressClass) As Task(Of List(Of ImportFileDetailsClass))
        ' A TcpListener on port 0 finds a free port. It is then stopped so the HttpListener can
        ' take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url As String = $"http://127.0.0.1:{DirectCast(probe.LocalEndpoint, IPEndPoint).Port}/pack.zip"
        probe.Stop()
        Using server As New HttpListener
            ' HttpListener prefixes must end in "/", so the prefix is the URL with "pack.zip"
            ' removed.
            server.Prefixes.Add(url.Replace("pack.zip", ""))
            server.Start()
            ' GetContext blocks until the download request arrives, so the single response is
            ' served on a pool thread.
            Dim serving As Task = Task.Run(Sub()
                                               Dim context As HttpListenerContext = server.GetContext()
                                               context.Response.ContentLength64 = pack.Length
                                               context.Response.OutputStream.Write(pack, 0, pack.Length)
                                               context.Response.Close()
                                           End Sub)
            Dim result = Await DesktopAppShared.DownloadMediaPackAsync(1000, url, progress)
            ' This waits for the serving task to finish, so its response is complete before the
            ' listener is disposed.
            Assert.True(serving.Wait(60000))
            Return result
        End Using
    End Function

    <Fact>
    Public Async Function APackIsDownloadedUnpackedAndItsItemsOutsideItsFolderAreSkipped() As Task
        Dim progress As New ProgressClass
        ' Counting the MyriadMediaPack folders before the download lets 566 show that the unpack
        ' folder was removed.
        Dim before As Integer = If(Directory.Exists(Path.Combine(Path.GetTempPath, "MyriadMediaPack")), Directory.GetDirectories(Path.Combine(Path.GetTempPath, "MyriadMediaPack")).Length, 0)
        ' One row climbs out of the pack folder with "../" and the other is an absolute path. Both
        ' are skipped, so no items are returned.
        Dim result As List(Of ImportFileDetailsClass) = Await DownloadAsync(NewPack("../item1.zip,0,False", "/tmp/item1.zip,1,True"), progress)
        Assert.Empty(result)
        ' Download and unpack succeed. The last step recorded is the import of item 2 of 2, with
        ' no success set.
        Assert.Equal("Downloading Media Pack:Success|Check/unpack Media Pack:Success|Importing from Media Pack (item 2 of 2):None", String.Join("|", progress.Actions.Select(Function(a) $"{a.Caption}:{a.Success}")))
        Assert.Equal(before, Directory.GetDirectories(Path.Combine(Path.GetTempPath, "MyriadMediaPack")).Length)
    End Function

End Class

''' <summary>
''' The media actions (008-6 to 008-9) on the items of a database, their audio in the profile's
''' media folder.
''' </summary>
Public Class MediaActionTests
    Implements IClassFixture(Of MediaActionTests.Library)

    ''' <summary>
    ''' The stand-in with the database "Library".
    ''' </summary>
    Public Class Library
        Inherits MyriadServer

        ''' <summary>
        ''' CreateMyriadDatabase is given no station names, so the database has its media tables but
        ''' no stations or schedule rows. One instance serves every test in the class, so each test
        ''' keeps to its own media ids (10s, 20s, 30s and so on).
        ''' </summary>
        Public Sub New()
            CreateMyriadDatabase("Library")
        End Sub
    End Class

    ''' <summary>
    ''' Shared by all tests in the class, so rows and media files one test leaves stay in place for
    ''' the others.
    ''' </summary>
    Private ReadOnly _Server As Library
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own empty temp folder
    ''' for its WAV and export files.
    ''' </summary>
    Private ReadOnly _Folder As String = NewFolder()

    Public Sub New(server As Library)
        _Server = server
    End Sub

    ''' <summary>
    ''' Puts the profile, the database and /silent before the given arguments. It runs the utility
    ''' against the fixture's ProgramData folder and returns the exit code with the combined output.
    ''' </summary>
    Private Function RunOn(ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Return RunUtility(_Server.Folder, {"/Profile=Test", "/Database=Library", "/silent"}.Concat(args).ToArray())
    End Function

    ''' <summary>
    ''' A tenth of a second of stereo WAV, in the test's folder under this name.
    ''' </summary>
    Private Function NewWav(name As String) As String
        Dim file As String = Path.Combine(_Folder, name)
        ' 4410 frames at 44100 Hz make 0.1 s over 2 channels. The file name without its extension
        ' becomes the title on import, so "Morning Jingle.wav" gives "Morning Jingle". File.Move
        ' throws if the target exists, so each test uses a name only once.
        IO.File.Move(Wave.WriteWav(2, 44100, 4410, AddressOf FrameNumberSignal), file)
        Return file
    End Function

    ''' <summary>
    ''' The item's title, Nothing when there is no item.
    ''' </summary>
    Private Function Title(mediaId As Integer) As String
        ' Query joins the columns of a row with "|". With one column, the row is the title itself.
        ' SingleOrDefault gives Nothing when no row matches.
        Return _Server.Query("Library", "SELECT [ItemTitle] FROM [Media] WHERE [MediaId] = @p0", mediaId).SingleOrDefault()
    End Function

    Private Function Audio(mediaId As Integer) As String
        ' The id is padded to five digits, so 20 gives "00020.wav". That width fits the 1 to 99999
        ' range the utility accepts.
        Return Path.Combine(_Server.MediaFolder, $"{mediaId:00000}.wav")
    End Function

    ''' <summary>
    ''' An item put straight into the database, with the audio of a new WAV file.
    ''' </summary>
    Private Sub AddItem(mediaId As Integer, modifiedUtc As Date)
        ' Writes the row without the utility, with the title "Item n". modifiedUtc is the date the
        ' lastModifiedAfter options filter on.
        _Server.Execute("Library", "INSERT INTO [Media] ([MediaId], [ItemTitle], [LastModifiedDateUtc]) VALUES (@p0, @p1, @p2)", mediaId, $"Item {mediaId}", modifiedUtc)
        ' The media folder may not exist until the first item is added; CreateDirectory does
        ' nothing if it already does.
        Directory.CreateDirectory(_Server.MediaFolder)
        IO.File.Copy(NewWav($"{mediaId}.wav"), Audio(mediaId))
    End Sub

    Private Shared Function Codec(file As String) As String
        ' With csv=p=0, ffprobe prints each stream's codec name on its own line with no label. The
        ' one-stream files here therefore give just a name such as "mp3".
        Dim info As New ProcessStartInfo("ffprobe", $"-v error -show_entries stream=codec_name -of csv=p=0 ""{file}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using probe As Process = Process.Start(info)
            ' The output is read to the end before the wait, so the child cannot block on a full
            ' pipe.
            Dim text As String = probe.StandardOutput.ReadToEnd().Trim()
            probe.WaitForExit()
            Return text
        End Using
    End Function

    <Fact>
    Public Sub ImportMediaFileMakesAnItemOfTheAudio()
        Dim jingle As String = NewWav("Morning Jingle.wav")
        Dim run = RunOn("/action=ImportMediaFile", $"/filename={jingle}", "/mediaId=10")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Result: Success", run.Output)
        Assert.Equal("Morning Jingle", Title(10))
        ' A WAV import stores the audio byte for byte.
        Assert.Equal(IO.File.ReadAllBytes(jingle), IO.File.ReadAllBytes(Audio(10)))

        ' An item already at the id is replaced.
        Dim evening As String = NewWav("Evening.wav")
        run = RunOn("/action=ImportMediaFile", $"/filename={evening}", "/mediaId=10")
        ' Importing onto a taken id reports the old item by its title before replacing it.
        Assert.Contains("Deleting existing Media Item 'Morning Jingle", run.Output)
        Assert.Equal("Evening", Title(10))
        Assert.Equal(IO.File.ReadAllBytes(evening), IO.File.ReadAllBytes(Audio(10)))

        ' What is not audio makes no item.
        Dim notes As String = Path.Combine(_Folder, "notes.txt")
        Dim fake As String = Path.Combine(_Folder, "fake.wav")
        IO.File.WriteAllText(notes, "not audio")
        ' The text starts with "RIFF" but is not a WAVE file. Its refusal shows the content is
        ' checked, not only the extension.
        IO.File.WriteAllText(fake, "RIFF but not a WAVE")
        For Each file As String In {notes, fake}
            run = RunOn("/action=ImportMediaFile", $"/filename={file}", "/mediaId=11")
            ' A failed import still exits with 0 and shows the failure only in the output.
            ' Argument errors, by contrast, exit with 255.
            Assert.Equal(0, run.ExitCode)
            Assert.Contains("Result: Failed!", run.Output)
            Assert.Null(Title(11))
            Assert.False(IO.File.Exists(Audio(11)))
        Next
    End Sub

    <Fact>
    Public Sub ExportMediaFileWritesEachFormatAndImportReadsThemBack()
        AddItem(20, Date.UtcNow)
        Dim wav As String = Path.Combine(_Folder, "export.wav")
        Assert.Contains("Result: Success", RunOn("/action=ExportMediaFile", $"/filename={wav}", "/mediaId=20").Output)
        ' WAV export is a plain copy of the stored audio.
        Assert.Equal(IO.File.ReadAllBytes(Audio(20)), IO.File.ReadAllBytes(wav))

        ' Each pair is a file extension and the codec ffprobe must report. The extension picks the
        ' encoder, so "ogg" gives vorbis and "wma" gives wmav2.
        For Each audioFormat In {("mp3", "mp3"), ("mp2", "mp2"), ("ogg", "vorbis"), ("wma", "wmav2")}
            Dim file As String = Path.Combine(_Folder, "export." & audioFormat.Item1)
            Assert.Contains("Result: Success", RunOn("/action=ExportMediaFile", $"/filename={file}", "/mediaId=20").Output)
            Assert.Equal(audioFormat.Item2, Codec(file))
        Next

        ' The other formats come back as WAV.
        Assert.Contains("Result: Success", RunOn("/action=ImportMediaFile", $"/filename={Path.Combine(_Folder, "export.mp3")}", "/mediaId=21").Output)
        Assert.Equal("export", Title(21))
        ' The MP3 is stored as 16-bit little-endian PCM, and its title comes from the file name
        ' "export".
        Assert.Equal("pcm_s16le", Codec(Audio(21)))

        ' No format, or no item.
        Dim flac As String = Path.Combine(_Folder, "export.flac")
        Dim run = RunOn("/action=ExportMediaFile", $"/filename={flac}", "/mediaId=20")
        Assert.Equal(0, run.ExitCode)
        ' FLAC is not among the export formats: exit 0, "Result: Failed!", and no file written.
        Assert.Contains("Result: Failed!", run.Output)
        Assert.False(IO.File.Exists(flac))
        Assert.Contains("Result: Failed!", RunOn("/action=ExportMediaFile", $"/filename={wav}", "/mediaId=22").Output)
        ' export.wav was written by the first export, yet it is gone after the failed export of
        ' the missing item 22. A failed export leaves no file at the target.
        Assert.False(IO.File.Exists(wav))
    End Sub

    <Fact>
    Public Sub TransportFileCarriesTheTitleAndAudioToAnotherId()
        Dim ident As String = NewWav("Station Ident.wav")
        ' Imported through the utility, not AddItem, so the title comes from the file name
        ' "Station Ident".
        Assert.Equal(0, RunOn("/action=ImportMediaFile", $"/filename={ident}", "/mediaId=30").ExitCode)
        Dim zip As String = Path.Combine(_Folder, "ident.zip")
        Dim run = RunOn("/action=ExportTransportFile", $"/filename={zip}", "/mediaId=30")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Result: Success", run.Output)

        ' Imported under a different id, the zip still carries both the title and the exact audio
        ' bytes.
        run = RunOn("/action=ImportTransportFile", $"/filename={zip}", "/mediaId=31")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Result: Success", run.Output)
        Assert.Equal("Station Ident", Title(31))
        Assert.Equal(IO.File.ReadAllBytes(ident), IO.File.ReadAllBytes(Audio(31)))
    End Sub

    <Fact>
    Public Sub DeleteMediaRemovesTheItemAndItsAudio()
        AddItem(40, Date.UtcNow)
        ' A filename of "-" goes with the id. The delete then removes both the row and the padded
        ' audio file.
        Dim run = RunOn("/action=DeleteMedia", "/filename=-", "/mediaId=40")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Result: Success", run.Output)
        Assert.Null(Title(40))
        Assert.False(IO.File.Exists(Audio(40)))

        ' 100000 is one past the highest id, so the run stops with 255 before touching anything.
        run = RunOn("/action=DeleteMedia", "/filename=-", "/mediaId=100000")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You must enter a Media Id from 1 to 99999", run.Output)
    End Sub

    <Fact>
    Public Sub ExportTransportFilesExportsTheItemsInUseOrThoseChanged()
        AddItem(50, New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc))
        AddItem(51, New Date(2022, 1, 1, 0, 0, 0, DateTimeKind.Utc))
        ' There is no item 52. The 50 to 52 range therefore yields only two zips, and 2021 falls
        ' between the dates of 50 and 51.
        AddItem(53, New Date(2023, 1, 1, 0, 0, 0, DateTimeKind.Utc))
        ' Sorted file names of a folder, so the order of export does not matter to the asserts.
        Dim exported = Function(folder As String) Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()

        Dim all As String = Path.Combine(_Folder, "all")
        Dim run = RunOn("/action=ExportTransportFiles", $"/exportPath={all}", "/startMediaId=50", "/endMediaId=52")
        Assert.Equal(0, run.ExitCode)
        ' Files are named by the padded id with a .zip extension. The "all" folder did not exist
        ' before the run.
        Assert.Equal({"00050.zip", "00051.zip"}, exported(all))

        Dim changed As String = Path.Combine(_Folder, "changed")
        Assert.Equal(0, RunOn("/action=ExportTransportFiles", $"/exportPath={changed}", "/startMediaId=50", "/endMediaId=53", "/lastModifiedAfter=2021-01-01T00:00:00Z").ExitCode)
        ' Only items changed after 2021 are exported: 51 (2022) and 53 (2023), not 50 (2020).
        Assert.Equal({"00051.zip", "00053.zip"}, exported(changed))

        ' A group's first run exports nothing; each later one what changed since the one before.
        Dim group As String = Path.Combine(_Folder, "group")
        Dim nightShift As String() = {"/action=ExportTransportFiles", $"/exportPath={group}", "/startMediaId=50", "/endMediaId=53", "/lastModifiedAfterGroup=Night Shift"}
        run = RunOn(nightShift)
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("First time this group has been used", run.Output)
        Assert.Empty(exported(group))
        ' Only 51 is newer than the stamp of the first run, so the second run adds just 00051.zip.
        _Server.Execute("Library", "UPDATE [Media] SET [LastModifiedDateUtc] = @p0 WHERE [MediaId] = 51", Date.UtcNow)
        Assert.Equal(0, RunOn(nightShift).ExitCode)
        Assert.Equal({"00051.zip"}, exported(group))
        ' An item that is not exported ends the run before the stamp, so the next run exports it.
        _Server.Execute("Library", "UPDATE [Media] SET [LastModifiedDateUtc] = @p0 WHERE [MediaId] = 53", Date.UtcNow)
        ' With its audio moved away, item 53 cannot be exported, and the run exits with 255
        ' without moving the group's stamp. Once the audio is back, the next run still sees 53 as
        ' changed. The 00051.zip from before is still in the folder.
        IO.File.Move(Audio(53), Audio(53) & ".away")
        Assert.Equal(255, RunOn(nightShift).ExitCode)
        IO.File.Move(Audio(53) & ".away", Audio(53))
        Assert.Equal(0, RunOn(nightShift).ExitCode)
        Assert.Equal({"00051.zip", "00053.zip"}, exported(group))
    End Sub

    <Fact>
    Public Sub MediaActionsRefuseWhatTheyCantDo()
        ' One set has no filename; the other has a filename and id 0. Both get the same message,
        ' so an id of 0 counts as missing.
        For Each args As String() In New String()() {New String() {"/mediaId=5"}, New String() {$"/filename={Path.Combine(_Folder, "a.wav")}", "/mediaId=0"}}
            Dim refused = RunOn({"/action=ImportMediaFile"}.Concat(args).ToArray())
            Assert.Equal(255, refused.ExitCode)
            Assert.Contains("Exit: You must specify a filename and a Media Id", refused.Output)
        Next

        ' A missing file exits with 255, unlike a file that is present but not audio, which exits
        ' with 0.
        Dim run = RunOn("/action=ImportMediaFile", $"/filename={Path.Combine(_Folder, "missing.wav")}", "/mediaId=5")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("could not be found", run.Output)

        run = RunOn("/action=ExportTransportFiles", "/startMediaId=1", "/endMediaId=2")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You must specify a path and a Media Id range", run.Output)

        ' A relative export path is refused, and the message names the reason InvalidPath.
        run = RunOn("/action=ExportTransportFiles", "/exportPath=relative/exports", "/startMediaId=1", "/endMediaId=2")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: exportPath 'relative/exports' is not valid (InvalidPath)", run.Output)

        Dim file As String = Path.Combine(_Folder, "file.txt")
        IO.File.WriteAllText(file, "")
        ' The folder would have to sit under an existing file, so it cannot be created.
        run = RunOn("/action=ExportTransportFiles", $"/exportPath={Path.Combine(file, "exports")}", "/startMediaId=1", "/endMediaId=2")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("does not exist and couldn't be created", run.Output)
    End Sub

End Class

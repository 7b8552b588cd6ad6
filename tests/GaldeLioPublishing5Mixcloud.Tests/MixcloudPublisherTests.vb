Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Publishing5.Mixcloud
Imports Mixcloud
Imports Newtonsoft.Json.Linq

''' <summary>
''' MixcloudPublisher as its host drives it, against the Mixcloud stand-in that each test starts
''' on a free loopback port.
''' </summary>
Public Class MixcloudPublisherTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder for the server's uploads and the test's files. Dispose deletes
    ''' it with all its contents.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "MixcloudPublisherTests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Server As MixcloudServer

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port. The listener is stopped at once so
        ' the server can take that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The account name "Test Station" is what the token lookup test expects back.
        _Server = New MixcloudServer(port, _Folder, "Test Station", "teststation")
        _Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

    Private Function NewPublisher(token As String) As MixcloudPublisher
        ' API and web addresses both point at the local server, so no request leaves the machine.
        Dim settings As New MixcloudSettings With {.AccessToken = token, .ApiUrl = _Server.Url, .WebUrl = _Server.Url}
        Return New MixcloudPublisher(settings) With {.SilentMode = True}
    End Function

    ''' <summary>
    ''' A second of 8 kHz mono 16-bit PCM: a 440 Hz tone.
    ''' </summary>
    Private Function WriteWave(name As String) As String
        Dim fileName As String = Path.Combine(_Folder, name)
        Using writer As New BinaryWriter(File.Create(fileName))
            Const Rate As Integer = 8000
            ' Standard RIFF/WAVE header: 36 + 16000 data bytes gives a RIFF size of 16036. A
            ' 16-byte fmt chunk follows: PCM (1), one channel, 8000 Hz.
            writer.Write("RIFF".ToCharArray) : writer.Write(36 + Rate * 2) : writer.Write("WAVEfmt ".ToCharArray)
            ' The byte rate is 8000 × 2 = 16000, with block align 2 and 16 bits per sample.
            writer.Write(16) : writer.Write(CShort(1)) : writer.Write(CShort(1)) : writer.Write(Rate) : writer.Write(Rate * 2)
            writer.Write(CShort(2)) : writer.Write(CShort(16)) : writer.Write("data".ToCharArray) : writer.Write(Rate * 2)
            For sample As Integer = 0 To Rate - 1
                ' The amplitude is 8000 of the 32767 a 16-bit sample can hold, so the tone never
                ' clips.
                writer.Write(CShort(Math.Sin(2 * Math.PI * 440 * sample / Rate) * 8000))
            Next
        End Using
        Return fileName
    End Function

    <Fact>
    Public Async Function ValidTokenIsAuthorisedAndInvalidOneIsRefusedInSilentMode() As Task
        Assert.True(Await NewPublisher(_Server.IssueToken()).CheckIsAuthorisedAsync(True))

        Dim refused As MixcloudPublisher = NewPublisher("not-issued")
        ' A token the server did not issue makes the check return False instead of throwing.
        Assert.False(Await refused.CheckIsAuthorisedAsync(True))
        ' The token is cleared, and the settings flagged for the host to save.
        Assert.Equal("", CType(refused.Settings, MixcloudSettings).AccessToken)
        Assert.True(refused.Settings.IsEdited)
    End Function

    <Fact>
    Public Async Function AccountNameIsReadForTheToken() As Task
        Assert.Equal("Test Station", Await NewPublisher(_Server.IssueToken()).GetAccountNameFromTokenAsync())

        Dim ex As Exception = Await Assert.ThrowsAsync(Of Exception)(Function() NewPublisher("not-issued").GetAccountNameFromTokenAsync())
        ' The exact text of the server's refusal comes back as the exception message.
        Assert.Equal("Invalid access token", ex.Message)
    End Function

    <Fact>
    Public Async Function PublishedItemIsHeldByMixcloudWithItsAudioAsMp3() As Task
        Dim picture As String = Path.Combine(_Folder, "cover.png")
        ' A few bytes that the test only compares after upload, never reads as an image.
        File.WriteAllBytes(picture, {137, 80, 78, 71, 1, 2, 3})
        ' The tag "house" appears twice and is sent once. The first section has no start time and
        ' sends "0". 95.7 s is sent as "95", cut down, not rounded.
        Dim item As New MixcloudUpload With {
            .Name = "Morning Show", .AudioFile = WriteWave("show.wav"), .PictureFilename = picture,
            .Description = "Live from Studio A", .Tags = {"house", "house", "techno"},
            .Sections = New List(Of MixcloudUploadSection) From {
                New MixcloudUploadSection With {.ArtistName = "The Band", .TrackTitle = "Opening"},
                New MixcloudUploadSection With {.ChapterName = "News", .StartTime = TimeSpan.FromSeconds(95.7)}}}
        Dim publisher As MixcloudPublisher = NewPublisher(_Server.IssueToken())
        ' A progress object is set so the final value can be read; it reaches 100 when publishing
        ' ends.
        publisher.Progress = New ProgressClass

        Assert.True(Await publisher.PublishItemAsync(item))
        Assert.Equal(100, publisher.Progress.CurrentActionProgress)

        ' The server keeps each upload in a folder of its own; Single asserts exactly one upload
        ' arrived.
        Dim folder As String = Assert.Single(Directory.GetDirectories(_Server.UploadsFolder))
        Dim stored As JObject = JObject.Parse(File.ReadAllText(Path.Combine(folder, "fields.json")))
        Dim fields As New Dictionary(Of String, String)
        For Each field As JProperty In stored("fields")
            fields(field.Name) = field.Value.ToString()
        Next
        Assert.Equal(New Dictionary(Of String, String) From {
            {"name", "Morning Show"}, {"description", "Live from Studio A"}, {"tags-0-tag", "house"}, {"tags-1-tag", "techno"},
            {"sections-0-artist", "The Band"}, {"sections-0-song", "Opening"}, {"sections-0-start_time", "0"},
            {"sections-1-chapter", "News"}, {"sections-1-start_time", "95"}}, fields)

        ' The picture's original file name is kept under "files", and its bytes are stored in a
        ' file named "picture".
        Assert.Equal("cover.png", stored("files")("picture").ToString())
        Assert.Equal(File.ReadAllBytes(picture), File.ReadAllBytes(Path.Combine(folder, "picture")))
        ' The WAV was converted: an MP3 starts with an ID3 tag or a frame sync.
        Dim audio As Byte() = File.ReadAllBytes(Path.Combine(folder, "mp3"))
        ' And binds tighter than Or, so the check passes when the file is over 1000 bytes and
        ' starts with "ID" or a frame sync (0xFF, then a byte with its top three bits set).
        Assert.True(audio.Length > 1000 AndAlso (audio(0) = AscW("I"c) AndAlso audio(1) = AscW("D"c) OrElse audio(0) = &HFF AndAlso (audio(1) And &HE0) = &HE0))

        item.Close()
        ' Close removes the converted file made for the upload.
        Assert.False(File.Exists(item.AudioFileToUpload))
    End Function

    <Fact>
    Public Async Function UploadRefusedByMixcloudThrowsWithItsAnswer() As Task
        Dim audio As String = Path.Combine(_Folder, "show.mp3")
        ' A hundred zero bytes under an .mp3 name. The server's refusal of the token, not the
        ' content, is what fails the upload.
        File.WriteAllBytes(audio, New Byte(99) {})
        Dim item As New MixcloudUpload With {.Name = "Morning Show", .AudioFile = audio}

        Dim ex As Exception = Await Assert.ThrowsAsync(Of Exception)(Function() NewPublisher("not-issued").PublishItemAsync(item))
        ' The message only has to contain the server's answer, since the publisher may add its own
        ' wording.
        Assert.Contains("Invalid access token", ex.Message)
        item.Close()
    End Function

    <Theory>
    <InlineData("missing audio file", GetType(FileNotFoundException))>
    <InlineData("unsupported audio format", GetType(NotSupportedException))>
    <InlineData("scheduled without a date", GetType(InvalidOperationException))>
    Public Async Function ItemThatFailsValidationIsRefusedBeforeAnyUpload(fault As String, refusal As Type) As Task
        ' A valid item, which each case below breaks in one way.
        Dim item As New MixcloudUpload With {.Name = "Morning Show", .AudioFile = WriteWave("show.wav")}
        Select Case fault
            Case "missing audio file"
                item.AudioFile = Path.Combine(_Folder, "gone.wav")
            Case "unsupported audio format"
                ' The file is rewritten under a .txt name, so the audio format cannot be told from
                ' the extension.
                item.AudioFile = Path.ChangeExtension(item.AudioFile, ".txt")
                File.WriteAllText(item.AudioFile, "not audio")
            Case "scheduled without a date"
                ' Scheduled publishing on a pro account, with no date set.
                item.IsProAccount = True
                item.PublishTimeType = PublishTimeEnum.Scheduled
        End Select

        ' ThrowsAsync with a Type passes only for exactly that type, not a subclass.
        Await Assert.ThrowsAsync(refusal, Function() NewPublisher(_Server.IssueToken()).PublishItemAsync(item))
        ' Refused before the audio was prepared, and nothing reached Mixcloud.
        Assert.Equal("", item.AudioFileToUpload)
        Assert.Empty(Directory.GetDirectories(_Server.UploadsFolder))
    End Function

End Class

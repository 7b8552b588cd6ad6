Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The Qnxt Audio Engine playing a station's log (StationTestDatabase) on a local engine on the
''' Windows-audio stand-in.
''' </summary>
Public Class QaeTests
    Implements IDisposable

    Private ReadOnly _Radio As New StationTestDatabase
    Private ReadOnly _Engine As New MediaEngine

    ''' <summary>
    ''' A 48 kHz stereo 16-bit WAV file of silence (as the engine tests' TestAudio.NewWaveFile, which
    ''' can't be linked here).
    ''' </summary>
    Private Shared Function NewWaveFile(duration As TimeSpan) As String
        Dim fileName = Path.Combine(Path.GetTempPath(), $"qae-{Guid.NewGuid():N}.wav")
        Dim bytes = CInt(48000 * duration.TotalSeconds) * 4
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + bytes)
            writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(48000)
            writer.Write(48000 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Encoding.ASCII.GetBytes("data"))
            writer.Write(bytes)
            writer.Write(New Byte(bytes - 1) {})
        End Using
        Return fileName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Engine.TerminatePlayers()
        _Radio.Dispose()
    End Sub

    ''' <summary>
    ''' A profile of the engine's defaults, in a profiles folder of the tests' own.
    ''' </summary>
    Private Shared Function NewProfile() As String
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Path.GetTempPath(), "GaldeLioQaeTests"))
        Return "Profile-" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Async Function TheLogsItemsPlayInTurnWithoutGo() As Task
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Dim tone As String = NewWaveFile(TimeSpan.FromSeconds(0.5))
        For hour As Integer = 0 To 23
            Assert.True(database.Media.WriteItem(New MediaItem(1000 + hour, $"Song {hour:00}", TimeSpan.FromSeconds(0.5)) With {.MediaLocation = tone}))
        Next
        Assert.True(Await New AutoSchedule(database, 1).AutoScheduleAsync(New AutoSchedule.AutoScheduleParams(Me, nine, nine.AddHours(1), AutoSchedule.AutoScheduleParams.ReasonEnum.PlayoutStart, Nothing) With {.SilentMode = True}))
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(), "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))

        Dim qae As New QnxtAudioEngine(database, _Engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1}
        Dim started As New Concurrent.BlockingCollection(Of Integer)
        Dim completed As New Concurrent.BlockingCollection(Of String)
        AddHandler _Engine.ActionEvent, Sub(s, player, e) If e.Action = PlayerEventArgs.ActionEnum.Started Then started.Add(e.MediaItem.MediaId)
        AddHandler qae.ItemCompletedEvent, Sub(s, e) completed.Add(e.Item.LogItem.ItemTitle)
        Assert.True(Await qae.ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = MyriadLog.GetSequenceWithHourStartIndex(nine), .NewMode = DbCoreShared.QaeModeEnum.Auto, .SilentMode = True}))
        Dim first As Integer = 1000 + nine.ToLocalTime().Hour, second As Integer = 1000 + nine.AddHours(1).ToLocalTime().Hour
        ' The hour's song, then the next hour's (the break between has no media).
        Assert.Equal({first, second}, qae.ActiveItems.GetAllItems().Select(Function(i) i.LogItem.MediaId))
        Assert.True(qae.QaeState.IsRunning)

        Assert.True(qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.User))
        Dim mediaId As Integer
        Assert.True(started.TryTake(mediaId, TimeSpan.FromSeconds(10)))
        Assert.Equal(first, mediaId)
        ' The first ends and the second starts by itself.
        Assert.True(started.TryTake(mediaId, TimeSpan.FromSeconds(10)))
        Assert.Equal(second, mediaId)
        Dim title As String = Nothing
        Assert.True(completed.TryTake(title, TimeSpan.FromSeconds(10)))
        Assert.Equal($"Song {nine.ToLocalTime().Hour:00}", title)
        qae.TerminateQae()
    End Function

End Class

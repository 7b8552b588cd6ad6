Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The Qnxt Audio Engine playing a station's log (StationTestDatabase) on a local engine on the
''' Windows-audio stand-in.
''' </summary>
Public Class QaeTests
    Implements IDisposable

    Private ReadOnly _Engine As New MediaEngine
    Private _Radio As StationTestDatabase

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
        _Radio?.Dispose()
    End Sub

    ''' <summary>
    ''' A profile of the engine's defaults, in a profiles folder of the tests' own.
    ''' </summary>
    Private Shared Function NewProfile() As String
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Path.GetTempPath(), "GaldeLioQaeTests"))
        Return "Profile-" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' Runs on a thread of its own: the hardware manager's tests (WCF under mono) leave a
    ''' completed transaction scope on pool threads, where SqlConnection.Open then fails.
    ''' </summary>
    <Fact>
    Public Sub TheLogsItemsPlayInTurnWithoutGo()
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim worker As New Thread(Sub()
                                     Try
                                         PlayTwoLogItems()
                                     Catch ex As Exception
                                         failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                     End Try
                                 End Sub)
        worker.Start()
        worker.Join()
        failure?.Throw()
    End Sub

    Private Sub PlayTwoLogItems()
        _Radio = New StationTestDatabase
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Dim tone As String = NewWaveFile(TimeSpan.FromSeconds(0.5))
        Assert.True(database.Media.WriteItem(New MediaItem(1, "One", TimeSpan.FromSeconds(0.5)) With {.MediaLocation = tone}))
        Assert.True(database.Media.WriteItem(New MediaItem(2, "Two", TimeSpan.FromSeconds(0.5)) With {.MediaLocation = tone}))
        ' Song One, an advert break with no media yet, Song Two.
        _Radio.Execute("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (1, @p0, 0)", nine)
        _Radio.Execute("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) VALUES " &
                       "(1, @p1, 0, 0, 1, 'One', @p0), (1, @p2, 1, 1, 0, 'Break', @p0), (1, @p3, 0, 0, 2, 'Two', @p0)",
                       nine, New LogItemSequence(nine, 0).Value, New LogItemSequence(nine, 1).Value, New LogItemSequence(nine, 2).Value)
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(), "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))

        Dim qae As New QnxtAudioEngine(database, _Engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1}
        Dim started As New BlockingCollection(Of Integer)
        Dim completed As New BlockingCollection(Of String)
        AddHandler _Engine.ActionEvent, Sub(s, player, e) If e.Action = PlayerEventArgs.ActionEnum.Started Then started.Add(e.MediaItem.MediaId)
        AddHandler qae.ItemCompletedEvent, Sub(s, e) completed.Add(e.Item.LogItem.ItemTitle)
        Assert.True(qae.ChangeMode(New LogItemSequence(nine, 0), DbCoreShared.QaeModeEnum.Auto, IQae.ChangeModeReasonEnum.User, False, False, True))
        Assert.Equal({"One", "Two"}, qae.ActiveItems.GetAllItems().Select(Function(i) i.LogItem.ItemTitle))
        Assert.True(qae.QaeState.IsRunning)

        Assert.True(qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.User))
        Dim mediaId As Integer
        Assert.True(started.TryTake(mediaId, TimeSpan.FromSeconds(10)))
        Assert.Equal(1, mediaId)
        ' One ends and Two starts by itself.
        Assert.True(started.TryTake(mediaId, TimeSpan.FromSeconds(10)))
        Assert.Equal(2, mediaId)
        Dim title As String = Nothing
        Assert.True(completed.TryTake(title, TimeSpan.FromSeconds(10)))
        Assert.Equal("One", title)
        qae.TerminateQae()
    End Sub

    <Fact>
    Public Sub QuickPlayPutsTheItemOnAFreePlayerAndPlaysIt()
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(), "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        Dim started As New BlockingCollection(Of Integer)
        AddHandler _Engine.ActionEvent, Sub(s, p, e) If e.Action = PlayerEventArgs.ActionEnum.Started Then started.Add(p.Reference)
        Dim item As New MediaItem(7, "Jingle", TimeSpan.FromSeconds(2)) With {.MediaLocation = NewWaveFile(TimeSpan.FromSeconds(2))}

        Dim player As MediaPlayerBase = PlayoutCoreShared.QuickPlayMediaItem(item, owner:=_Engine)
        Assert.NotNull(player)
        Assert.Equal(7, player.State.MediaItem.MediaId)
        Dim reference As Integer
        Assert.True(started.TryTake(reference, TimeSpan.FromSeconds(10)))
        Assert.Equal(player.Reference, reference)
    End Sub

End Class

Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The Qnxt Audio Engine playing a station's log (StationTestDatabase) on a local engine on the
''' Windows-audio stand-in.
''' </summary>
Public Class QaeTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own engine; NewQae and
    ''' the tests share it, and Dispose terminates its players.
    ''' </summary>
    Private ReadOnly _Engine As New MediaEngine
    ''' <summary>
    ''' Only NewQae sets this, so it stays Nothing in the quick-play test; that is why Dispose uses
    ''' ?. on it.
    ''' </summary>
    Private _Radio As StationTestDatabase

    ''' <summary>
    ''' A 48 kHz stereo 16-bit WAV file of silence (as the engine tests' TestAudio.NewWaveFile, which
    ''' can't be linked here).
    ''' </summary>
    Private Shared Function NewWaveFile(duration As TimeSpan) As String
        ' The file gets a unique name in the temp folder and is never deleted here.
        Dim fileName = Path.Combine(Path.GetTempPath(), $"qae-{Guid.NewGuid():N}.wav")
        ' Each frame is 4 bytes (2 channels of 2 bytes); 0.5 s gives CInt(24000) * 4 = 96000 data
        ' bytes, and CInt rounds any part frame to the nearest whole one.
        Dim bytes = CInt(48000 * duration.TotalSeconds) * 4
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size is the 44-byte header less the 8 bytes of "RIFF" and this field, plus
            ' the data.
            writer.Write(36 + bytes)
            writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk is 16 bytes: format 1 (PCM), 2 channels, 48000 samples/s, byte rate
            ' 48000 * 4, block align 4, 16 bits; BinaryWriter writes Integer as 4 and Short as 2
            ' little-endian bytes, matching the field widths.
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(48000)
            writer.Write(48000 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Encoding.ASCII.GetBytes("data"))
            writer.Write(bytes)
            ' A new Byte array is all zero, which is silence in 16-bit PCM.
            writer.Write(New Byte(bytes - 1) {})
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' Runs after every test; the database is disposed only when NewQae made one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Engine.TerminatePlayers()
        _Radio?.Dispose()
    End Sub

    ''' <summary>
    ''' A profile of the engine's defaults, in a profiles folder of the tests' own.
    ''' </summary>
    Private Shared Function NewProfile() As String
        ' The folder name is fixed, so every test's profiles share it, and the GUID in the profile
        ' name keeps them apart.
        Environment.SetEnvironmentVariable("ProgramData", Path.Combine(Path.GetTempPath(), "GaldeLioQaeTests"))
        Return "Profile-" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' Runs the test on a thread of its own: the hardware manager's tests (WCF under mono) leave a
    ''' completed transaction scope on pool threads, where SqlConnection.Open then fails.
    ''' </summary>
    Private Shared Sub RunOnOwnThread(test As Action)
        ' An exception escaping a plain thread would end the process, so it is captured on the
        ' worker and rethrown on the caller with its original stack trace.
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim worker As New Thread(Sub()
                                     Try
                                         test()
                                     Catch ex As Exception
                                         failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                     End Try
                                 End Sub)
        worker.Start()
        ' Join comes before reading failure, so the worker's write to it is visible here.
        worker.Join()
        failure?.Throw()
    End Sub

    <Fact>
    Public Sub TheLogsItemsPlayInTurnWithoutGo()
        RunOnOwnThread(AddressOf PlayTwoLogItems)
    End Sub

    ''' <summary>
    ''' An engine in Auto for station 1, whose log holds Song One (oneLength long), an advert break
    ''' with no media yet, and Song Two.
    ''' </summary>
    Private Function NewQae(oneLength As TimeSpan) As QnxtAudioEngine
        ' Assigned to the field straight away, so Dispose frees the database even if an assertion
        ' below fails.
        _Radio = New StationTestDatabase
        ' All three items are referenced to this UTC hour, and their sequences are indexes 0, 1
        ' and 2 within it.
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Assert.True(database.Media.WriteItem(New MediaItem(1, "One", oneLength) With {.MediaLocation = NewWaveFile(oneLength)}))
        Assert.True(database.Media.WriteItem(New MediaItem(2, "Two", TimeSpan.FromSeconds(0.5)) With {.MediaLocation = NewWaveFile(TimeSpan.FromSeconds(0.5))}))
        _Radio.Execute("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (1, @p0, 0)", nine)
        ' The songs point at media 1 and 2 written above; the break row has media id 0.
        _Radio.Execute("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) VALUES " &
                       "(1, @p1, 0, 0, 1, 'One', @p0), (1, @p2, 1, 1, 0, 'Break', @p0), (1, @p3, 0, 0, 2, 'Two', @p0)",
                       nine, New LogItemSequence(nine, 0).Value, New LogItemSequence(nine, 1).Value, New LogItemSequence(nine, 2).Value)
        ' AndAlso creates the players only if the profile loaded.
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(), "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        Dim qae As New QnxtAudioEngine(database, _Engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1}
        ' Auto from the hour's first item; the active items end up as One and Two only, without
        ' the break.
        Assert.True(qae.ChangeMode(New LogItemSequence(nine, 0), DbCoreShared.QaeModeEnum.Auto, IQae.ChangeModeReasonEnum.User, False, False, True))
        Return qae
    End Function

    Private Sub PlayTwoLogItems()
        Dim qae = NewQae(TimeSpan.FromSeconds(0.5))
        ' Engine events arrive on other threads; these collections hand them to the test, which
        ' waits with a 10 s TryTake instead of sleeping.
        Dim started As New BlockingCollection(Of Integer)
        Dim completed As New BlockingCollection(Of String)
        ' Records media ids in start order; the second TryTake succeeds only if Two starts without
        ' a second GoPressed.
        AddHandler _Engine.ActionEvent, Sub(s, player, e) If e.Action = PlayerEventArgs.ActionEnum.Started Then started.Add(e.MediaItem.MediaId)
        AddHandler qae.ItemCompletedEvent, Sub(s, e) completed.Add(e.Item.LogItem.ItemTitle)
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
        ' Completions go to their own collection, so it does not matter whether One's completion
        ' arrives before or after Two starts.
        Assert.True(completed.TryTake(title, TimeSpan.FromSeconds(10)))
        Assert.Equal("One", title)
        ' Stops the engine before the worker thread returns; Dispose still terminates the players
        ' afterwards.
        qae.TerminateQae()
    End Sub

    ''' <summary>
    ''' The item playing pauses and plays on; the one waiting is taken afresh from the log, then
    ''' dumped; recalculating needs the engine running.
    ''' </summary>
    <Fact>
    Public Sub TheActiveItemsPauseRecalculateAndDump()
        RunOnOwnThread(Sub()
                           ' One is 30 s long so it keeps playing while the test pauses, edits and
                           ' dumps.
                           Dim qae = NewQae(TimeSpan.FromSeconds(30))
                           Assert.True(qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.Hardware_GO_line))
                           Dim one = qae.ActiveItems.GetItem(0)
                           Assert.True(one.IsPausable)
                           Assert.False(qae.ActiveItems.GetItem(1).IsPausable)
                           ' Index 0 is the playing item and 1 the waiting one; GetItem past the
                           ' end gives Nothing, not an exception.
                           Assert.Null(qae.ActiveItems.GetItem(2))
                           ' The toggle pauses One's player, and One stays pausable, so a second
                           ' toggle can play it on.
                           Assert.True(one.TogglePlayPause())
                           Assert.Equal(MediaPlayerState.StatusEnum.Paused, DirectCast(one, QaeMediaItem).Player.State.Status)
                           Assert.True(one.IsPausable)

                           ' Changes only the database row; RecalculateTiming must re-read Two
                           ' from the log, while the playing One stays the same object.
                           _Radio.Execute("UPDATE [LogItems] SET [ItemTitle] = @p0 WHERE [MediaId] = @p1", "Two (edited)", 2)
                           Assert.True(qae.RecalculateTimingCommand.CanExecute())
                           Assert.True(qae.RecalculateTiming())
                           Assert.Equal({"One", "Two (edited)"}, qae.ActiveItems.GetAllItems().Select(Function(i) i.LogItem.ItemTitle))
                           Assert.Same(one, qae.ActiveItems.GetItem(0))

                           qae.DumpItemCommand.Execute(qae.ActiveItems.GetItem(1))
                           ' The test polls for up to 10 s for the count to fall to 1 rather than
                           ' expecting it at once.
                           Assert.True(SpinWait.SpinUntil(Function() qae.ActiveItems.ItemsCount = 1, TimeSpan.FromSeconds(10)))
                           ' In standby, recalculation is refused both through the command and as
                           ' a direct call.
                           qae.ChangeToStandbyMode(IQae.ChangeModeReasonEnum.User, True)
                           Assert.False(qae.RecalculateTimingCommand.CanExecute())
                           Assert.False(qae.RecalculateTiming())
                           qae.TerminateQae()
                       End Sub)
    End Sub

    <Fact>
    Public Sub QuickPlayPutsTheItemOnAFreePlayerAndPlaysIt()
        ' Needs no QAE or database, so it runs on the test's own thread, unlike the other two
        ' tests.
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(), "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        Dim started As New BlockingCollection(Of Integer)
        ' Records player references instead of media ids, so the player that started can be
        ' matched to the one QuickPlayMediaItem returned.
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

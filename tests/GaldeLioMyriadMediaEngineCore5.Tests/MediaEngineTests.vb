Imports System.Collections.Concurrent
Imports System.Threading
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The engine's players on the Windows-audio stand-in, one test at a time (the audio library is
''' started and stopped with the engine).
''' </summary>
Public Class MediaEngineTests
    Implements IDisposable

    ''' <summary>
    ''' Plays short wave files through the media engine's players and checks the actions, states and
    ''' play logs that result. Event handlers push player actions into a blocking queue, and the
    ''' test thread drains it with timeouts through NextAction. Each test first builds the engine
    ''' from an XML settings profile, or from none for the defaults. It then attaches handlers
    ''' through Player before cueing or playing, and waits for Started, Cued, Closed or notification
    ''' actions in the order they occur. Dispose terminates the players, so the next test starts
    ''' with a new engine.
    ''' </summary>
    Private ReadOnly _Engine As New MediaEngine
    ''' <summary>
    ''' Player threads fill this queue, and NextAction empties it. NextAction discards actions of
    ''' other kinds while it searches, so waits must follow the order in which actions occur.
    ''' </summary>
    Private ReadOnly _Actions As New BlockingCollection(Of PlayerEventArgs)

    Private Function CreateEngine(settingsXml As String) As Boolean
        ' AndAlso skips CreatePlayers when the profile fails to load. The result is False if
        ' either step fails.
        Return _Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(settingsXml), "", True) AndAlso
               _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True)
    End Function

    Private Function Player(reference As Integer) As MediaPlayerLocal
        ' Each call attaches another handler, so calling Player twice for one reference would
        ' queue every action twice.
        Dim result = DirectCast(_Engine.MediaPlayers.Players(reference), MediaPlayerLocal)
        AddHandler result.ActionEvent, Sub(sender, e) _Actions.Add(e)
        Return result
    End Function

    Private Function NextAction(action As PlayerEventArgs.ActionEnum) As PlayerEventArgs
        Dim e As PlayerEventArgs = Nothing
        ' Each take waits up to 10 seconds, and the wait restarts after every action that does not
        ' match. The total wait can therefore exceed 10 seconds while unrelated actions keep
        ' arriving.
        Do While _Actions.TryTake(e, TimeSpan.FromSeconds(10))
            If e.Action = action Then Return e
        Loop
        Throw New TimeoutException($"No {action} action")
    End Function

    Private Shared Function Item(mediaId As Integer, duration As TimeSpan) As MediaItem
        Return New MediaItem With {.MediaId = mediaId, .MediaLocation = NewWaveFile(duration)}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Engine.TerminatePlayers()
    End Sub

    <Fact>
    Public Sub APlayerCuesPlaysAnItemToItsEndAndTheEngineLogsIt()
        ' Two players are configured, and the XML gives a device and channel pair for only the
        ' first.
        Assert.True(CreateEngine("<mediaEngineSettings><numberPlayers>2</numberPlayers>" &
                                 "<player><device>Stand-in 8 Channel</device><channelPair>1</channelPair></player></mediaEngineSettings>"))
        Assert.Equal(2, _Engine.MediaPlayers.NumberPlayers)
        Dim logsAvailable As New ManualResetEventSlim
        AddHandler _Engine.NewPlayLogsAvailableEvent, Sub(s, e) logsAvailable.Set()
        Dim p = Player(1)
        Dim cued As MediaPlayerLocal.ItemCuedEventClass = Nothing
        AddHandler p.ItemCuedEvent, Sub(s, e) cued = e
        Dim positions As New ConcurrentQueue(Of SmoothStream5.AudioPlayer.PositionChangedEventArgs)
        AddHandler p.ActualPositionChangedEvent, Sub(s, e) positions.Enqueue(e)

        Assert.True(p.CueItem(Item(42, TimeSpan.FromSeconds(0.6)), Nothing))
        Assert.Equal(42, cued.MediaItem.MediaId)
        ' The item sets no length, so the cued duration comes from the file. It is compared to one
        ' decimal place.
        Assert.Equal(0.6, cued.Duration.TotalSeconds, 1)
        Assert.Same(p, _Engine.MediaPlayers.GetPlayerByMediaId(42))
        ' While player 1 is only cued, the count for Stopped is expected to be 2. Once it plays,
        ' the count for Running is 1.
        Assert.Equal(2, _Engine.MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Stopped))

        Assert.True(p.Play(PlayerEventArgs.ActionSourceEnum.User))
        Assert.Equal(PlayerEventArgs.ActionSourceEnum.User, NextAction(PlayerEventArgs.ActionEnum.Started).ActionSource)
        Assert.Equal(1, _Engine.MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Running))

        ' The item ends by itself, so Closed carries Playback as its source, and the player
        ' returns to Idle.
        Dim closed = NextAction(PlayerEventArgs.ActionEnum.Closed)
        Assert.Equal(PlayerEventArgs.ActionSourceEnum.Playback, closed.ActionSource)
        Assert.Equal(42, closed.MediaItem.MediaId)
        Assert.Equal(MediaPlayerState.StatusEnum.Idle, p.State.Status)
        Assert.NotEmpty(positions)
        ' Every reported position must lie between zero and that event's duration.
        Assert.All(positions, Sub(e) Assert.InRange(e.Position, TimeSpan.Zero, e.Duration))
        ' The play log becomes available through an event after the close, so the test waits for
        ' the event before reading the logs.
        Assert.True(logsAvailable.Wait(TimeSpan.FromSeconds(5)))
        Dim log = _Engine.GetPlayLogs(True).Single()
        Assert.Equal(42, log.MediaId)
        Assert.InRange(log.PlayedDuration.TotalSeconds, 0.5, 2)
        ' The first GetPlayLogs(True) call took the only entry, so a second call returns none.
        Assert.Empty(_Engine.GetPlayLogs(True))
    End Sub

    <Fact>
    Public Sub AnEditorsPreviewPlayerPlaysOutsideTheEnginesPlayers()
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile("<mediaEngineSettings><previewDevice>Stand-in 8 Channel</previewDevice></mediaEngineSettings>"), "", True))
        ' No CreatePlayers call is made, and the preview player, disposed by Using, never appears
        ' in Players.
        Using p = _Engine.CreatePreviewPlayer()
            ' Attached directly, because Player only looks up the engine's own players.
            AddHandler p.ActionEvent, Sub(sender, e) _Actions.Add(e)
            Assert.True(p.CueItem(Item(7, TimeSpan.FromSeconds(0.3)), Nothing))
            Assert.True(p.Play(PlayerEventArgs.ActionSourceEnum.User))
            Assert.Equal(7, NextAction(PlayerEventArgs.ActionEnum.Closed).MediaItem.MediaId)
        End Using
        Assert.Empty(_Engine.MediaPlayers.Players)
    End Sub

    <Fact>
    Public Sub ThePlayLogHoldsTheTimePlayedNotThePositionReached()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        ' The item plays for about 0.5 s and then jumps to 2 s of 3 s, leaving about 1 s to play,
        ' so the real play time is near 1.5 s. The range 1.2 to 2.4 accepts that and excludes the
        ' 3 s that a length based on position would give.
        Assert.True(p.PlayItem(Item(5, TimeSpan.FromSeconds(3)), Nothing))
        Thread.Sleep(500)
        Assert.True(p.SeekActualPosition(TimeSpan.FromSeconds(2), PlayerEventArgs.ActionSourceEnum.User))
        NextAction(PlayerEventArgs.ActionEnum.Closed)
        Assert.InRange(_Engine.GetPlayLogs(True).Single().PlayedDuration.TotalSeconds, 1.2, 2.4)
    End Sub

    <Fact>
    Public Sub AListPlaysEntryAfterEntryAndStopsCuedAfterAPause()
        Assert.True(CreateEngine(Nothing))
        ' With no settings XML the engine uses DefaultNumberPlayers. This test uses player 2, so
        ' that default must be at least 2.
        Assert.Equal(MediaEngineSettings.DefaultNumberPlayers, _Engine.MediaPlayers.NumberPlayers)
        Dim p = Player(2)
        ' MediaId -99 identifies the list itself. The cued player reports the list, not its first
        ' entry.
        Dim list As New MediaList With {.MediaId = -99}
        list.AddItem(Item(1, TimeSpan.FromSeconds(0.3)))
        list.AddItem(Item(2, TimeSpan.FromSeconds(0.3)))
        list.AddItem(New MediaItem With {.MediaId = 3, .ContentType = MediaItem.ContentTypesEnum.Pause})
        list.AddItem(Item(4, TimeSpan.FromSeconds(0.3)))

        Assert.True(p.CueList(list, Nothing))
        Assert.Equal(-99, p.State.MediaItem.MediaId)
        ' Items 1 and 2 each raise Started. At the Pause entry the player raises Cued with
        ' Playback as its source and waits, cued.
        Assert.True(p.Play(PlayerEventArgs.ActionSourceEnum.ApplicationCode))
        NextAction(PlayerEventArgs.ActionEnum.Started)
        NextAction(PlayerEventArgs.ActionEnum.Started)
        Assert.Equal(PlayerEventArgs.ActionSourceEnum.Playback, NextAction(PlayerEventArgs.ActionEnum.Cued).ActionSource)

        Assert.Equal(MediaPlayerState.StatusEnum.Cued, p.State.Status)
        ' Only the two entries that were played are logged, not the pause or item 4.
        Assert.Equal({1, 2}, _Engine.GetPlayLogs(False).Select(Function(l) l.MediaId))
        Assert.True(p.Close(PlayerEventArgs.ActionSourceEnum.User))
        Assert.Equal(-99, NextAction(PlayerEventArgs.ActionEnum.Closed).MediaItem.MediaId)
    End Sub

    <Fact>
    Public Sub AFadeLowersTheVolumeSaysWhenItPassesTheLevelAndClosesTheItem()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        Dim volumes As New ConcurrentQueue(Of Single)
        AddHandler p.CurrentVolumeChangedEvent, Sub(s, v) volumes.Enqueue(v)
        Assert.True(p.PlayItem(Item(7, TimeSpan.FromSeconds(3)), Nothing))
        ' The test expects one volume change keyed by the Fade reason, then FadeNotification once
        ' the volume is at or below 0.5. It also expects Closed between 0.6 and 1.5 seconds in,
        ' and no volume changes left afterwards.
        Assert.True(p.Fade(TimeSpan.FromSeconds(0.2), TimeSpan.FromSeconds(0.5), 0.5, MediaPlayerState.VolumeChangeReasonEnum.Fade))
        Assert.Equal({CInt(MediaPlayerState.VolumeChangeReasonEnum.Fade)}, p.GetVolumeChangeReferences())

        NextAction(PlayerEventArgs.ActionEnum.FadeNotification)
        Assert.InRange(p.CurrentVolume, 0, 0.5)
        Dim closed = NextAction(PlayerEventArgs.ActionEnum.Closed)
        Assert.InRange(closed.Position.TotalSeconds, 0.6, 1.5)
        Assert.Equal(0, volumes.Last())
        ' Pairs each volume with the next one. Every step must be equal or lower, so the volume
        ' never rises during the fade.
        Assert.True(volumes.Zip(volumes.Skip(1), Function(a, b) b <= a).All(Function(down) down))
        Assert.Empty(p.GetVolumeChanges())
    End Sub

    <Fact>
    Public Sub APositionNotificationIsGivenOnceWhenThePositionIsReached()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        Assert.True(p.CueItem(Item(8, TimeSpan.FromSeconds(1)), Nothing))
        p.AddPositionNotification(New SmoothStream5.AudioPlayer.PositionNotification With {.Position = TimeSpan.FromSeconds(0.3), .NotifyReference = 7, .UserData = 9})
        p.AddPositionNotification(New SmoothStream5.AudioPlayer.PositionNotification With {.Position = TimeSpan.FromSeconds(0.5), .NotifyReference = 8, .UserData = 9})
        ' The removal names reference 8 with UserData 9, so only the 0.5 s notification is
        ' dropped, and only reference 7 is expected to fire.
        Assert.True(p.RemovePositionNotification(8, 9))
        Assert.True(p.Play(PlayerEventArgs.ActionSourceEnum.User))

        Dim notified = NextAction(PlayerEventArgs.ActionEnum.PositionNotification)
        Assert.Equal(7, notified.NotifyReference)
        Assert.Equal(9, notified.UserData)
        ' Allows up to 0.5 s of lag after the 0.3 s mark.
        Assert.InRange(notified.Position.TotalSeconds, 0.3, 0.8)
        NextAction(PlayerEventArgs.ActionEnum.Closed)
        ' Once Closed has been taken, no PositionNotification is left in the queue, so reference 7
        ' fired only once.
        Assert.DoesNotContain(_Actions, Function(e) e.Action = PlayerEventArgs.ActionEnum.PositionNotification)
    End Sub

    <Fact>
    Public Sub AClosingPlayerSaysSoUntilItsClosedActionHasBeenRaised()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        Dim closingWhenClosed As Boolean
        ' Records ClosingInProgress from inside the Closed handler. Because the flag is asserted
        ' right after Close, Closed must be raised before Close returns, with the flag still True
        ' at that point.
        AddHandler p.ActionEvent, Sub(s, e) If e.Action = PlayerEventArgs.ActionEnum.Closed Then closingWhenClosed = p.State.ClosingInProgress
        Assert.True(p.CueItem(Item(5, TimeSpan.FromSeconds(1)), Nothing))
        Assert.False(p.State.ClosingInProgress)
        Assert.True(p.Close(PlayerEventArgs.ActionSourceEnum.User))
        Assert.True(closingWhenClosed)
        Assert.False(p.State.ClosingInProgress)
    End Sub

    <Fact>
    Public Sub APlayerThatFailsToLoadAnItemIsLeftEmpty()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        ' The path names a file that does not exist. CueItem returns False, the player stays Idle,
        ' and it is still offered as the available audio player.
        Assert.False(p.CueItem(New MediaItem With {.MediaId = 6, .MediaLocation = IO.Path.Combine(IO.Path.GetTempPath(), $"none-{Guid.NewGuid():N}.wav")}, Nothing))
        Assert.Equal(MediaPlayerState.StatusEnum.Idle, p.State.Status)
        Assert.Same(p, _Engine.MediaPlayers.GetAvailablePlayer(MediaItem.ContentTypesEnum.Audio))
    End Sub

    <Fact>
    Public Sub AnActionTakenOverInItsPreviewIsNotCarriedOut()
        Assert.True(CreateEngine(Nothing))
        Dim p = Player(1)
        ' Marking Started as handled in the preview stops Play, which returns False and leaves the
        ' player cued. PositionChange is not handled, so the seek below goes ahead.
        AddHandler p.PreviewActionEvent, Sub(s, e) e.Handled = (e.Action = PlayerEventArgs.ActionEnum.Started)
        Assert.True(p.CueItem(Item(9, TimeSpan.FromSeconds(1)), Nothing))

        Assert.False(p.Play(PlayerEventArgs.ActionSourceEnum.User))
        Assert.Equal(MediaPlayerState.StatusEnum.Cued, p.State.Status)
        Assert.True(p.SeekPosition(TimeSpan.FromSeconds(0.5), PlayerEventArgs.ActionSourceEnum.User))
        ' The position is compared to one decimal place.
        Assert.Equal(0.5, NextAction(PlayerEventArgs.ActionEnum.PositionChange).Position.TotalSeconds, 1)
    End Sub

    <Fact>
    Public Sub PlayersAreNotCreatedOnAnOutputThatDoesNotExist()
        ' An unknown device makes player creation fail, and the engine is left with zero players,
        ' not a partial set.
        Assert.False(CreateEngine("<mediaEngineSettings><numberPlayers>1</numberPlayers><player><device>No Such Device</device></player></mediaEngineSettings>"))
        Assert.Equal(0, _Engine.MediaPlayers.NumberPlayers)
    End Sub

End Class

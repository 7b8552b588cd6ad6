Imports System.Collections.Concurrent
Imports System.Threading
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' A remote engine made as the playout program makes it, on a player that an engine in the test
''' serves through the engine host's WCF contracts.
''' </summary>
Public Class RemoteMediaEngineTests

    <Fact>
    Public Sub ARemoteEnginePlaysAnItemOnTheHostsPlayerAndGetsItsEventsAndPlayLog()
        ' The settings ask for one player. The host engine and the remote engine load this same
        ' profile.
        Dim profileName = NewProfile("<mediaEngineSettings><numberPlayers>1</numberPlayers></mediaEngineSettings>")
        Dim hostEngine As New MediaEngine
        Assert.True(hostEngine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, profileName, "", True) AndAlso
                    hostEngine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        ' Serves the host engine's first player over net.tcp on a free loopback port, which the
        ' remote address below uses.
        Dim host As New TestEngineHost(hostEngine)
        Dim remote As New MediaEngine
        Try
            ' As 006's Application.CreateSharedMediaEngine makes it.
            Assert.True(remote.LoadProfile(Nothing, profileName, "", True))
            ' The address, the application GUID and the station id are all set before the remote
            ' players are created.
            remote.RemoteEngineAddress = $"localhost:{host.Port}"
            remote.ApplicationGuid = Guid.NewGuid()
            remote.StationId = -1
            Assert.True(remote.CreatePlayers(MediaEngine.PlayerTypeEnum.Remote, True))
            Assert.True(remote.CreateRecorders(True))
            Assert.Equal(1, remote.MediaPlayers.NumberPlayers)

            ' Events are queued in their order of arrival, and NextAction takes them one at a time
            ' with a time-out.
            Dim actions As New BlockingCollection(Of PlayerEventArgs)
            AddHandler remote.ActionEvent, Sub(engine, sender, e) actions.Add(e)
            Dim logsAvailable As New ManualResetEventSlim
            AddHandler remote.NewPlayLogsAvailableEvent, Sub(s, e) logsAvailable.Set()

            Dim player = remote.MediaPlayers.Players(1)
            ' The 0.6 s tone plays to its end with no further call, so Cued, Started and Closed
            ' are expected in that order.
            Assert.True(player.CueItem(New MediaItem(7, "Remote", TimeSpan.FromSeconds(0.6)) With {.MediaLocation = NewWaveFile(TimeSpan.FromSeconds(0.6))}))
            Assert.Equal(PlayerEventArgs.ActionEnum.Cued, NextAction(actions).Action)
            Assert.Equal(MediaPlayerState.StatusEnum.Cued, player.State.Status)
            Assert.True(player.PlayPause(PlayerEventArgs.ActionSourceEnum.User))
            Assert.Equal(PlayerEventArgs.ActionEnum.Started, NextAction(actions).Action)
            ' Reads the host's own player, which shows that PlayPause on the remote player reached
            ' the host.
            Assert.Equal(MediaPlayerState.StatusEnum.Playing, hostEngine.MediaPlayers.Players(1).State.Status)
            Dim closed = NextAction(actions)
            Assert.Equal(PlayerEventArgs.ActionEnum.Closed, closed.Action)
            Assert.Equal(7, closed.MediaItem.MediaId)
            Assert.Equal(MediaPlayerState.StatusEnum.Idle, player.State.Status)

            ' Play logs are announced by a separate event, so the test waits up to ten seconds for
            ' it before reading them.
            Assert.True(logsAvailable.Wait(TimeSpan.FromSeconds(10)))
            Dim log = remote.GetPlayLogs(True).Single()
            Assert.Equal(7, log.MediaId)
            ' The item is 0.6 s long, and the window of 0.5 to 2 s allows for timing slack.
            Assert.InRange(log.PlayedDuration.TotalSeconds, 0.5, 2)
        Finally
            ' Teardown goes from client to server: remote players first, then the service host,
            ' then the host engine's players.
            remote.TerminatePlayers()
            host.Dispose()
            hostEngine.TerminatePlayers()
        End Try
    End Sub

    ''' <summary>
    ''' Waits up to ten seconds for the next queued event and throws TimeoutException, so a missing
    ''' event cannot block the test forever.
    ''' </summary>
    Private Shared Function NextAction(actions As BlockingCollection(Of PlayerEventArgs)) As PlayerEventArgs
        Dim e As PlayerEventArgs = Nothing
        If Not actions.TryTake(e, TimeSpan.FromSeconds(10)) Then Throw New TimeoutException("No action")
        Return e
    End Function

End Class

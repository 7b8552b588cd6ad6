Imports System.Threading
Imports GaldeLio.Smx5.CoreAudio

''' <summary>
''' The library as its host runs it, on the Windows-audio stand-in: each test makes its own audio
''' file and reads what the stand-in endpoint played from the WAV file it wrote.
''' </summary>
<Collection("Smx5")>
Public Class SmxPlayerTests
    Implements IDisposable

    ''' <summary>
    ''' Used as the open timeout in most tests and, in the pipe test, as the outer limit on how long
    ''' to wait for an open that was given only 0.5 s.
    ''' </summary>
    Private Shared ReadOnly OpenTimeout As TimeSpan = TimeSpan.FromSeconds(4)

    ''' <summary>
    ''' Folder is the Wave module's property, so TempPath and WriteWav put each test's source files
    ''' in the same fresh directory that the endpoint writes its output WAV into, and Dispose
    ''' removes all of it.
    ''' </summary>
    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), $"smx5-test-{Guid.NewGuid():N}")
        Directory.CreateDirectory(Folder)
        MMDeviceEnumerator.OutputFolder = Folder
        Smx.InitialiseLibrary(DebugMode.Off)
    End Sub

    ''' <summary>
    ''' Deletes the folder recursively. The library is not terminated here, so the next test's
    ''' constructor initialises it again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Casts to the concrete enumerator from the CoreAudio namespace so tests can reach its
    ''' Endpoints and RemoveDevice.
    ''' </summary>
    Private Shared ReadOnly Property Enumerator As MMDeviceEnumerator
        Get
            Return DirectCast(Smx.MMDeviceEnumerator, MMDeviceEnumerator)
        End Get
    End Property

    ''' <summary>
    ''' Single throws unless exactly one render device has this name.
    ''' </summary>
    Private Shared Function Device(name As String) As SmxDeviceInfo
        Return SmxDeviceEnumerator.RenderDevices.Single(Function(d) d.Name = name)
    End Function

    ''' <summary>
    ''' Blocks on the task, so a failed open surfaces as an AggregateException. The default pair is
    ''' channels 1 and 2.
    ''' </summary>
    Private Shared Sub Open(player As SmxPlayer, fileName As String, device As SmxDeviceInfo, Optional pair As SmxTypes.SmxChannelsEnum = SmxTypes.SmxChannelsEnum.Channels01x02)
        player.OpenAsync(fileName, SmxTypes.AudioSourceTypeEnum.AudioFile, device, pair, OpenTimeout).Wait()
    End Sub

    ''' <summary>
    ''' Cues, then plays, each waited on in that order.
    ''' </summary>
    Private Shared Sub CueAndPlay(player As SmxPlayer)
        player.CueAsync().Wait()
        player.PlayAsync().Wait()
    End Sub

    ''' <summary>
    ''' Finds the endpoint whose Id matches the device ID and reads the WAV written by its last
    ''' client. ReadWav sets channels from the header.
    ''' </summary>
    Private Shared Function Played(device As SmxDeviceInfo, ByRef channels As Integer) As Short()()
        Return ReadWav(Enumerator.Endpoints.Single(Function(e) e.Id = device.ID).LastClient.OutputPath, channels)
    End Function

    ''' <summary>
    ''' Passing Nothing to the ByRef parameter hands over a temporary, so the channel count is
    ''' discarded.
    ''' </summary>
    Private Shared Function Played(device As SmxDeviceInfo) As Short()()
        Return Played(device, Nothing)
    End Function

    <Fact>
    Public Sub InitialiseReadsRegistryOverridesAndTerminateShutsDown()
        Const key As String = "SOFTWARE\GaldeLio\Smx5"
        ' Terminates first so the following initialise starts from an uninitialised library with
        ' the registry override in place.
        Smx5.TerminateSmx5Library()
        Assert.False(Smx.IsInitialised)
        Try
            Using rk = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
                rk.SetValue("MMCSSClassName", "Pro Audio")
            End Using

            ' InitialiseLibrary reports success as 0, and so does TerminateSmx5Library below.
            Assert.Equal(0, Smx.InitialiseLibrary(DebugMode.Off))

            Assert.True(Smx.IsInitialised)
            Assert.Equal("Pro Audio", Smx.MMCSSClassName)
            Assert.Equal(2, SmxDeviceEnumerator.RenderDevices.Count)
            Assert.Equal(0, Smx5.TerminateSmx5Library())
            Assert.False(Smx.IsInitialised)
        Finally
            ' Removes the key even if an assertion fails. False means a missing key raises no
            ' error.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(key, False)
            ' Resets the shared setting so later tests in the collection do not run with the
            ' override.
            Smx.MMCSSClassName = "Audio"
        End Try
    End Sub

    <Fact>
    Public Sub EnumerateDevicesListsEndpointsWithTheirFormats()
        Dim render = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render).ToList()
        Dim capture = SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture).ToList()

        Assert.Equal({"Stand-in 8 Channel", "Stand-in Stereo"}, render.Select(Function(d) d.Name))
        ' One output per stereo pair: the 8-channel device gives 8 / 2 = 4, and the stereo device
        ' gives 1.
        Assert.Equal({4UI, 1UI}, render.Select(Function(d) d.SmxOutputCount))
        Assert.Equal({False, True}, render.Select(Function(d) d.IsDefault))
        Assert.All(render, Sub(d)
                               Assert.Equal(48000, d.Format.Frequency)
                               Assert.Equal(16, d.Format.BitsPerSample)
                               Assert.Equal(-1S, d.WaveDeviceId)
                           End Sub)
        Assert.Equal("{0.0.0.00000000}.{stand-in-stereo}", render(1).ID)
        Assert.Equal("Stand-in Line In", capture.Single().Name)
        Assert.Equal(Smx.DeviceTypeEnum.Capture, capture.Single().Type)
    End Sub

    <Fact>
    Public Sub OpensWavAndOpusFilesAndPlaysOpusToTheEnd()
        ' 22050 mono frames at 44100 Hz make 0.5 s.
        Dim wav As String = WriteWav(1, 44100, 22050, Function(f, c) CShort(f Mod 1000))
        ' One second of a 440 Hz sine at amplitude 10000 on both channels, which opusenc encodes
        ' below.
        Dim source As String = WriteWav(2, 48000, 48000, Function(f, c) CShort(10000 * Math.Sin(2 * Math.PI * 440 * f / 48000)))
        Dim opus As String = TempPath(".opus")
        ' WaitForExit makes sure the encoded file is complete before the player opens it.
        Using encoder = Process.Start(New ProcessStartInfo("opusenc", $"--quiet ""{source}"" ""{opus}""") With {.UseShellExecute = False})
            encoder.WaitForExit()
        End Using
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, stereo)
            Assert.Equal(TimeSpan.FromSeconds(0.5), events.OpenedDuration)
            ' Reports the file's own rate, 44100, not the device's 48000.
            Assert.Equal(44100UI, player.SourceFrequency)
            player.CloseAsync().Wait()

            Open(player, opus, stereo)
            Assert.Equal(TimeSpan.FromSeconds(1), events.OpenedDuration)
            Assert.Equal(48000UI, player.SourceFrequency)
            CueAndPlay(player)
            ' The first end was the close of the WAV file.
            Assert.True(events.WaitFor("AudioEndReached", times:=2))
            Assert.Equal(SmxTypes.AudioEndReachedReasonEnum.EndOfSource, events.EndReason)
            player.CloseAsync().Wait()
        End Using

        ' The whole second, up to its last sample.
        Dim frames = Played(stereo)
        ' These are the indices of frames with a non-zero left sample. Sin is 0 at frame 0, so the
        ' first one is at least 1, and the range allows for up to 100 frames fewer than a full
        ' second.
        Dim sounding = Enumerable.Range(0, frames.Length).Where(Function(i) frames(i)(0) <> 0).ToList()
        Assert.InRange(sounding.Last() - sounding.First() + 1, 47900, 48000)

        ' An open that does not end (a pipe that nothing writes yet) times out.
        Dim pipe As String = TempPath(".opus")
        ' mkfifo makes a named pipe. Opening it for reading blocks until something opens it for
        ' writing.
        Process.Start(New ProcessStartInfo("mkfifo", $"""{pipe}""") With {.UseShellExecute = False}).WaitForExit()
        Using player As New SmxPlayer(1, "test")
            Dim opening As Task = player.OpenAsync(pipe, SmxTypes.AudioSourceTypeEnum.AudioFile, stereo, SmxTypes.SmxChannelsEnum.Channels01x02, TimeSpan.FromSeconds(0.5))
            ' True only if the open finished, by its own 0.5 s timeout, before the 4 s outer
            ' limit.
            Dim ended As Boolean = Task.WhenAny(opening, Task.Delay(OpenTimeout)).Result Is opening
            ' Opening and closing the pipe for writing releases any reader still blocked on it.
            ' This runs before the assertion, so it happens whether or not the open ended.
            File.OpenWrite(pipe).Close()
            Assert.True(ended)
            ' The timeout error arrives wrapped in the task's AggregateException.
            Assert.Contains("A timeout occurred", opening.Exception.InnerException.Message)
        End Using
    End Sub

    <Fact>
    Public Sub CuePlayPauseSeekStopAndCloseRaiseTheirEventsAndMovePosition()
        ' 96000 frames at 48 kHz make 2 s, and each frame encodes its own number.
        Dim wav As String = WriteWav(2, 48000, 96000, AddressOf FrameNumberSignal)
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, stereo)
            player.CueAsync().Wait()
            Assert.Equal(Smx.PlayerStateEnum.Cued, player.State)
            Assert.Equal(0, player.PlayAsync().Result)
            Thread.Sleep(400)

            Assert.Equal(0, player.PauseAsync().Result)
            Dim paused As TimeSpan = player.Position
            Assert.InRange(paused.TotalSeconds, 0.1, 0.9)
            Thread.Sleep(200)
            ' Exact equality: the position must not move at all while paused.
            Assert.Equal(paused, player.Position)

            player.PlayAsync().Wait()
            Assert.Equal(0, player.Seek(TimeSpan.FromSeconds(1)))
            Thread.Sleep(200)
            Assert.InRange(player.Position.TotalSeconds, 1.0, 1.9)

            player.StopAsync().Wait()
            Assert.InRange(events.StoppedPlayed.TotalSeconds, 1.0, 1.9)
            ' Stop returns the player to Opened, not Closed, so it can be cued and played again.
            Assert.Equal(Smx.PlayerStateEnum.Opened, player.State)

            CueAndPlay(player)
            Thread.Sleep(200)
            Assert.InRange(player.Position.TotalSeconds, 0.02, 0.9)

            player.CloseAsync().Wait()
            Assert.Equal(Smx.PlayerStateEnum.Closed, player.State)
            ' Cued twice, Started three times (play, resume after pause, play after stop), Paused
            ' once, Stopped twice (the explicit stop and the close of a playing player), and
            ' Closed once.
            Assert.Equal({2, 3, 1, 2, 1}, {"Cued", "Started", "Paused", "Stopped", "Closed"}.Select(Function(e) events.Count(e)))
        End Using

        ' From the start to the pause, from the seek (aligned down to whole ticks per sample) to
        ' the stop, and from the start again.
        Dim frames = PlayedFrameNumbers(Played(stereo))
        ' Indices where the frame number does not follow the previous one: each is a seek or a
        ' restart.
        Dim jumps = Enumerable.Range(1, frames.Count - 1).Where(Function(i) frames(i) <> frames(i - 1) + 1).ToList()
        Assert.Equal(0, frames(0))
        Assert.Equal(2, jumps.Count)
        ' The pause fell between 0.1 s (4800) and 0.9 s (43200).
        Assert.InRange(frames(jumps(0) - 1), 4800, 43200)
        ' The seek to 1 s lands at frame 48000 or up to 10 frames before it.
        Assert.InRange(frames(jumps(0)), 47990, 48000)
        ' The second jump is the replay from the start after stop.
        Assert.Equal(0, frames(jumps(1)))
    End Sub

    <Fact>
    Public Sub RendersStereoIntoTheChosenPairAndReportsTheEndOfSource()
        ' 24000 frames make 0.5 s, the expected final position below.
        Dim wav As String = WriteWav(2, 48000, 24000, AddressOf FrameNumberSignal)
        Dim eightChannel As SmxDeviceInfo = Device("Stand-in 8 Channel")

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, eightChannel, SmxTypes.SmxChannelsEnum.Channels05x06)
            CueAndPlay(player)
            Assert.True(events.WaitFor("AudioEndReached"))
            Assert.Equal(SmxTypes.AudioEndReachedReasonEnum.EndOfSource, events.EndReason)
            Assert.InRange(player.Position.TotalSeconds, 0.49, 0.6)
            player.CloseAsync().Wait()
        End Using

        Dim channels As Integer
        Dim frames = Played(eightChannel, channels)
        Assert.Equal(8, channels)
        ' Zero-based columns 4 and 5 are channels 5 and 6. Every source frame 0 to 23999 must
        ' arrive there, in order.
        Assert.Equal(Enumerable.Range(0, 24000), PlayedFrameNumbers(frames, left:=4))
        ' The six channels outside the pair stay silent in every frame.
        Assert.All(frames, Sub(f) Assert.Equal({0S, 0S, 0S, 0S, 0S, 0S}, {f(0), f(1), f(2), f(3), f(6), f(7)}))
    End Sub

    <Fact>
    Public Sub TheEndIsReportedAgainAfterASeekBackAndWithoutTheDescriptionOfTheItemBefore()
        Dim wav As String = WriteWav(2, 48000, 24000, AddressOf FrameNumberSignal)
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, stereo)
            player.CloseAsync().Wait()
            ' Closing an opened item that never played still raises AudioEndReached, with this
            ' description.
            Assert.Equal("Player is being closed", events.EndDescription)

            Open(player, wav, stereo)
            CueAndPlay(player)
            Assert.True(events.WaitFor("AudioEndReached", times:=2))
            ' The second item's natural end carries an empty description, not the one left from
            ' the close.
            Assert.Equal("", events.EndDescription)
            Assert.Equal(0, player.Seek(TimeSpan.Zero))
            ' Seeking back after the end plays the item again and raises a third AudioEndReached.
            Assert.True(events.WaitFor("AudioEndReached", times:=3))
            Assert.Equal(SmxTypes.AudioEndReachedReasonEnum.EndOfSource, events.EndReason)
            Assert.InRange(player.Position.TotalSeconds, 0.49, 0.6)
            player.CloseAsync().Wait()
        End Using
    End Sub

    <Fact>
    Public Sub RemovingTheDeviceEndsPlaybackWithDeviceRemoved()
        ' 192000 frames make 4 s, so the device is removed while audio is still playing.
        Dim wav As String = WriteWav(2, 48000, 192000, AddressOf FrameNumberSignal)
        Dim eightChannel As SmxDeviceInfo = Device("Stand-in 8 Channel")

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, eightChannel)
            CueAndPlay(player)
            Thread.Sleep(200)
            Enumerator.RemoveDevice(eightChannel.ID)
            Assert.True(events.WaitFor("AudioEndReached", timeoutSeconds:=2))
            Assert.Equal(SmxTypes.AudioEndReachedReasonEnum.DeviceRemoved, events.EndReason)
            player.CloseAsync().Wait()
        End Using
        ' Ends with the library terminated. The next test's constructor initialises it again.
        Smx.TerminateLibrary()
    End Sub

    <Fact>
    Public Sub SeamlessLoopRepeatsItsAudioAndRaisesLoopEvents()
        ' 57600 frames make 1.2 s.
        Dim wav As String = WriteWav(2, 48000, 57600, AddressOf FrameNumberSignal)
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")
        ' Saves the shared settings so Finally can restore them after they are lowered to 0.2 s.
        Dim minLoopDuration As TimeSpan = Smx.MinLoopDuration
        Dim minLoopEndBeforeAudioEnd As TimeSpan = Smx.MinLoopEndBeforeAudioEnd
        Smx.MinLoopDuration = TimeSpan.FromSeconds(0.2)
        Smx.MinLoopEndBeforeAudioEnd = TimeSpan.FromSeconds(0.2)
        Try
            Using player As New SmxPlayer(1, "test")
                Dim events As New PlayerRecorder(player)
                Open(player, wav, stereo)
                Dim reference As Integer
                ' Loop from 0.3 s for 0.3 s (ending at 0.6 s), three passes. The ByRef reference
                ' returns 1 for this first loop.
                player.AddLoop(TimeSpan.FromSeconds(0.3), TimeSpan.FromSeconds(0.3), 3, reference)
                Assert.Equal(1, reference)
                CueAndPlay(player)
                Assert.True(events.WaitFor("AudioEndReached"))
                player.CloseAsync().Wait()

                Assert.Equal(1, events.Count("LoopStarted"))
                ' One LoopEnded per pass: the first two have no exit type, and the last ends as
                ' PlayedToEnd.
                Assert.Equal(New Smx.LoopExitedType() {Smx.LoopExitedType.None, Smx.LoopExitedType.None, Smx.LoopExitedType.PlayedToEnd}, events.LoopEndedTypes.ToArray())
            End Using
        Finally
            Smx.MinLoopDuration = minLoopDuration
            Smx.MinLoopEndBeforeAudioEnd = minLoopEndBeforeAudioEnd
        End Try

        ' 0 to 0.6 s, 0.3 to 0.6 s twice more, then on to the end: 1.8 s in all.
        Dim frames = PlayedFrameNumbers(Played(stereo))
        ' 28800 + 14400 + 14400 + 28800 = 86400 frames, which is 1.8 s at 48 kHz.
        Dim expected = Enumerable.Range(0, 28800).Concat(Enumerable.Range(14400, 14400)).Concat(Enumerable.Range(14400, 14400)).Concat(Enumerable.Range(28800, 28800))
        Assert.Equal(expected, frames)
    End Sub

    <Fact>
    Public Sub ExitLoopAtNextEndStopsAfterThePassPlayingAndRaisesLoopEnded()
        Dim wav As String = WriteWav(2, 48000, 96000, AddressOf FrameNumberSignal)
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")
        Dim minLoopEndBeforeAudioEnd As TimeSpan = Smx.MinLoopEndBeforeAudioEnd
        Smx.MinLoopEndBeforeAudioEnd = TimeSpan.FromSeconds(0.2)
        Try
            Using player As New SmxPlayer(1, "test")
                Dim events As New PlayerRecorder(player)
                Open(player, wav, stereo)
                ' Loop from 0.4 s to 1.6 s, three passes. Nothing discards the loop reference.
                player.AddLoop(TimeSpan.FromSeconds(0.4), TimeSpan.FromSeconds(1.2), 3, Nothing)
                CueAndPlay(player)
                ' By the loop start, the read-ahead holds all three passes and the rest of the file.
                Assert.True(events.WaitFor("LoopStarted"))
                ' Asked after the first pass has begun, so only that pass plays and the output has
                ' no repeat.
                Assert.Equal(0, player.ExitLoop(Smx.ExitLoopEnum.ExitAtNextEnd))
                Assert.True(events.WaitFor("AudioEndReached"))
                player.CloseAsync().Wait()

                Assert.Equal(Smx.LoopExitedType.ExitedEarly, events.LoopEndedTypes.Single())
            End Using
        Finally
            Smx.MinLoopEndBeforeAudioEnd = minLoopEndBeforeAudioEnd
        End Try

        ' One pass of the loop, then on to the end: 2 s.
        Assert.Equal(Enumerable.Range(0, 96000), PlayedFrameNumbers(Played(stereo)))
    End Sub

    <Fact>
    Public Sub LevelsShowTheSourceAndVolumeAndGainScaleTheOutput()
        ' A square wave changing sign every 24 frames, never zero, at 8000 on the left and 16000
        ' on the right.
        Dim wav As String = WriteWav(2, 48000, 48000, Function(f, c) CShort(If((f \ 24) Mod 2 = 0, 1, -1) * If(c = 0, 8000, 16000)))
        Dim stereo As SmxDeviceInfo = Device("Stand-in Stereo")
        Dim left, right As Single

        Using player As New SmxPlayer(1, "test")
            Dim events As New PlayerRecorder(player)
            Open(player, wav, stereo)
            ' Volume 0.25 times VolumeScale 2 gives an overall gain of 0.5, so the output becomes
            ' 4000 and 8000.
            player.Volume = 0.25
            player.VolumeScale = 2
            CueAndPlay(player)
            Thread.Sleep(300)
            ' The source levels come before volume: 8000/32767 ≈ 0.244 and 16000/32767 ≈ 0.488,
            ' checked to three decimals.
            player.GetSourceLevels(left, right)
            Assert.True(events.WaitFor("AudioEndReached"))
            player.CloseAsync().Wait()
        End Using

        Assert.Equal(8000 / 32767, left, 3)
        Assert.Equal(16000 / 32767, right, 3)
        Dim frames = Played(stereo).Where(Function(f) f(0) <> 0).ToList()
        ' Since no source sample is zero, all 48000 frames must appear in the output.
        Assert.Equal(48000, frames.Count)
        Assert.All(frames, Sub(f) Assert.Equal({4000, 8000}, {Math.Abs(CInt(f(0))), Math.Abs(CInt(f(1)))}))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub StreamMetadataIsPublishedWithMetadataChangedUnlessSwitchedOff(enabled As Boolean)
        ' RIFF INFO ids, which WriteWav stores in a LIST/INFO chunk.
        Dim tags As New Dictionary(Of String, String) From {{"INAM", "Morning Show"}, {"IART", "GaldeLio"}}
        Dim wav As String = WriteWav(2, 48000, 4800, AddressOf FrameNumberSignal, tags)
        Dim enableMfStreamMetadata As Boolean = Smx.EnableMfStreamMetadata
        Smx.EnableMfStreamMetadata = enabled
        Try
            Using player As New SmxPlayer(1, "test")
                Dim events As New PlayerRecorder(player)
                ' Opened as a stream through a file URI rather than as an audio file.
                player.OpenAsync(New Uri(wav).AbsoluteUri, SmxTypes.AudioSourceTypeEnum.AudioStream, Device("Stand-in Stereo"), SmxTypes.SmxChannelsEnum.Channels01x02, OpenTimeout).Wait()
                ' Waits up to 10 s for the metadata to appear.
                Assert.True(SpinWait.SpinUntil(Function() player.Metadata IsNot Nothing, 10000))
                Assert.Equal({"INAM:Morning Show", "IART:GaldeLio"}, player.Metadata.Select(Function(m) $"{m.Item1}:{m.Item2}"))
                player.CloseAsync().Wait()
                ' Metadata is read whether or not the setting is on. Only the MetadataChanged
                ' event depends on it, raised once when enabled.
                Assert.Equal(If(enabled, 1, 0), events.Count("MetadataChanged"))
            End Using
        Finally
            ' Restores the shared setting for later tests in the collection.
            Smx.EnableMfStreamMetadata = enableMfStreamMetadata
        End Try
    End Sub

End Class

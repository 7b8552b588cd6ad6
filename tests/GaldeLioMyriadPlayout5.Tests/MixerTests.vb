Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayout5.DRAirLite
Imports NativeMethods = DRAirLite.NativeMethods

''' <summary>
''' 006's mixers, made and started as its Application's StartApplicationAsync does, against a desk
''' the test plays: fader and mic-live changes reach MixerInterface's events.
''' </summary>
Public Class MixerTests

    ''' <summary>
    ''' Shared time-out for every blocking wait in these tests and in NetworkLinkTests, so a missing
    ''' event or connection fails after 20 seconds instead of hanging the run.
    ''' </summary>
    Friend Shared ReadOnly Wait As TimeSpan = TimeSpan.FromSeconds(20)

    ''' <summary>
    ''' Collects the mixer's fader changes ("index STATE") and mic-live changes ("mic True").
    ''' </summary>
    Friend Shared Function Watch(mixer As MixerInterface) As BlockingCollection(Of String)
        ' The mixer's events may be raised on its own threads, so they go into a
        ' BlockingCollection that the test thread blocks on with TryTake; each event becomes a
        ' string so that tests can compare ordered lists.
        Dim seen As New BlockingCollection(Of String)
        AddHandler mixer.ChannelFaderStateChangeEvent, Sub(s, e) seen.Add($"{e.ChannelIndex} {e.ChannelState.FaderState}")
        AddHandler mixer.MicLiveActiveChangeEvent, Sub(s, e) seen.Add($"mic {e.MicLiveActive}")
        Return seen
    End Function

    ''' <summary>
    ''' Waits for this change, passing over others (a first reading reports every fader).
    ''' </summary>
    Friend Shared Sub AwaitChange(seen As BlockingCollection(Of String), expected As String)
        ' Every TryTake waits up to Wait for the next item, and items that don't match are
        ' consumed and dropped, so later calls only see what arrives after this match; expected
        ' changes must therefore be awaited in the order they are raised.
        Dim item As String = Nothing
        Do
            Assert.True(seen.TryTake(item, Wait), $"no '{expected}'")
        Loop Until item = expected
    End Sub

    <Fact>
    Public Sub AeqDeskFaderAndMicFramesReachTheEvents()
        ' 006 fixes the desk's port (2600); the test's desk listens there on loopback.
        Dim desk As New TcpListener(IPAddress.Loopback, 2600)
        desk.Start()
        Dim mixer As New AEQMixer(Nothing, Nothing, Nothing) With {.ConnectionSettings = "127.0.0.1"}
        mixer.Initialise()
        Dim seen = Watch(mixer)
        ' Builds one frame as the head bytes, then the name in ASCII, then the state alone when
        ' there is no name or a 0 and the state when there is one, then the mixer's own checksum
        ' over all of these; for example, the "Mic 2" frame is 2 + 5 + 2 + 1 = 10 bytes.
        Dim frame = Function(head As Byte(), name As String, state As Byte) As Byte()
                        Dim bytes = head.Concat(Encoding.ASCII.GetBytes(name)).Concat(If(name = "", New Byte() {state}, New Byte() {0, state})).ToArray()
                        Return bytes.Concat({mixer.GetChecksum(bytes)}).ToArray()
                    End Function
        Try
            mixer.StartConnection()
            ' The accept is started after StartConnection and waited for at most Wait, so a mixer
            ' that never connects fails the assert rather than blocking.
            Dim accept = desk.AcceptTcpClientAsync()
            Assert.True(accept.Wait(Wait), "the mixer did not connect")
            Using client = accept.Result
                Dim stream = client.GetStream()
                ' All three frames are written back to back and may reach the mixer in a single
                ' read, so its parser has to split them by their own framing.
                For Each bytes In {frame({&H46, 5}, "", 1), frame({&H53, 1}, "Mic 2", 1), frame({&H53, 1}, "Mic 2", 0)}
                    stream.Write(bytes, 0, bytes.Length)
                Next
                ' Unlike AwaitChange, each event is compared in exact order with nothing allowed
                ' in between; a named frame raises the channel's fader change and then the
                ' mic-live change.
                For Each expected In {"5 OPEN", "1 OPEN", "mic True", "1 CLOSED", "mic False"}
                    Dim item As String = Nothing
                    Assert.True(seen.TryTake(item, Wait), $"no '{expected}'")
                    Assert.Equal(expected, item)
                Next
                ' Stopped while the desk still holds the line: once the desk hangs up, the mixer's connection
                ' reconnects and is Disconnected between attempts, which AEQMixer.StopConnection leaves running.
                mixer.StopConnection()
            End Using
        Finally
            ' Runs again on the success path, so the test relies on StopConnection being callable
            ' twice; desk.Stop then releases port 2600 for later runs.
            mixer.StopConnection()
            desk.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AeqFramesWithABadChecksumOrOutOfRangeChannelAreDropped()
        Dim mixer As New AEQMixer(Nothing, Nothing, Nothing)
        mixer.Initialise()
        Dim seen = Watch(mixer)
        ' The first frame carries a literal 0 in place of its checksum, the second has a correct
        ' checksum but channel 9, and only the third is valid, so exactly one event is expected.
        mixer.ProcessBytes({&H46, 2, 1, 0})
        mixer.ProcessBytes({&H46, 9, 1, mixer.GetChecksum({&H46, 9, 1})})
        mixer.ProcessBytes({&H46, 2, 1, mixer.GetChecksum({&H46, 2, 1})})
        Assert.Equal({"2 OPEN"}, seen.ToArray())
        ' A count of 0 shows that the rejected bytes are not kept in the buffer, where they could
        ' spoil the parsing of later frames.
        Assert.Equal(0, mixer.BufferCount)
    End Sub

    <Fact>
    Public Sub AeqTrailerBytesAndTheFirstChannelAreRead()
        Dim mixer As New AEQMixer(Nothing, Nothing, Nothing)
        mixer.Initialise()
        Dim seen = Watch(mixer)
        Dim state As Byte() = New Byte() {&H53, 0}.Concat(Encoding.ASCII.GetBytes("Mic 1")).Concat(New Byte() {0, 1}).ToArray()
        Dim fader As Byte() = {&H46, 2, 1}
        ' One call feeds the state frame and its checksum, a stray trailer byte, and then the
        ' fader frame and its checksum, so the parser has to skip the trailer and still read the
        ' second frame.
        mixer.ProcessBytes(state.Concat({mixer.GetChecksum(state), CByte(&HAF)}).Concat(fader).Concat({mixer.GetChecksum(fader)}).ToArray())
        ' Channel 0 counts as a valid channel, and the state frame raises its fader change before
        ' its mic-live change.
        Assert.Equal({"0 OPEN", "mic True", "2 OPEN"}, seen.ToArray())
        Assert.Equal(0, mixer.BufferCount)
    End Sub

    <Fact>
    Public Sub SrmMessagesReachTheEvents()
        ' Mono's SerialPort can't be opened here, so the desk's lines go to the parser the port feeds.
        Dim mixer As New SRMMixer(Nothing, Nothing)
        mixer.Initialise()
        Dim seen = Watch(mixer)
        ' Lines are fed in the order the port would deliver them; the final comparison is exact,
        ' so any line that raises no event must not add one.
        For Each line In {"SER:1234", "#", "#25", "#62", "#35", "#61", "#2X", "!B800000000"}
            mixer.MessageFromMixer(line)
        Next
        Assert.Equal("1234", mixer.MixerSerialNumber)
        ' The 12 expected events come from 8 lines, and the last line reports every listed channel
        ' from 0 to 8 except 4 in a single message.
        Assert.Equal({"4 OPEN", "mic True", "4 CLOSED", "mic False", "0 OPEN", "1 CLOSED", "2 CLOSED", "3 CLOSED",
                      "5 CLOSED", "6 CLOSED", "7 CLOSED", "8 CLOSED"}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub DRAirliteFaderReachesTheEventsAndLampsReachTheConsole()
        Dim mixer As New DRAirLiteMixer(Nothing, Nothing, Nothing) With {.ConnectionSettings = "{""DeviceIndex"":0}"}
        mixer.Initialise()
        ' Set before StartConnection; the assert that follows it requires the yellow LED of
        ' channel 3 to appear on the console as the Cued track once the connection starts.
        mixer.ChannelStates(3).LedColor = MixerInterface.ChannelState.LedColorEnum.Yellow
        Dim seen = Watch(mixer)
        Try
            Assert.True(mixer.StartConnection())
            Assert.Equal(NativeMethods.TrackID.Cued, NativeMethods.GetTrack(3))
            ' The first reading reports the faders, so AwaitChange skips any other channels until
            ' channel 0 shows as closed.
            AwaitChange(seen, "0 CLOSED")
            ' The test drives the console's fader 0 itself; opening it has to raise the fader
            ' change and then mic True.
            NativeMethods.SetFader(0, True)
            AwaitChange(seen, "0 OPEN")
            AwaitChange(seen, "mic True")
            NativeMethods.SetFader(0, False)
            AwaitChange(seen, "0 CLOSED")
            AwaitChange(seen, "mic False")
        Finally
            mixer.StopConnection()
            ' The fader is reset after the mixer is stopped, so later runs start with fader 0
            ' closed.
            NativeMethods.SetFader(0, False)
        End Try
        Dim other As New DRAirLiteMixer(Nothing, Nothing, Nothing) With {.ConnectionSettings = "{""DeviceIndex"":1}"}
        other.Initialise()
        ' StartConnection has to report False for device index 1 rather than throw.
        Assert.False(other.StartConnection())
    End Sub

End Class

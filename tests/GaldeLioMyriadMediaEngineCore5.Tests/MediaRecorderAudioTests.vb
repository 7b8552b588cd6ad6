Imports System.IO
Imports System.Threading
Imports GaldeLio.SmoothStream5

''' <summary>
''' A recorder of the engine on the Windows-audio stand-in's capture endpoint (its line input plays
''' a tone in real time).
''' </summary>
Public Class MediaRecorderAudioTests

    <Fact>
    Public Sub ARecordingOfTwoSecondsSavesAWaveFileOfTwoSeconds()
        Dim engine As New MediaEngine
        Try
            ' NewProfile(Nothing) writes no settings file into the new profile folder.
            Assert.True(engine.LoadProfile(Nothing, NewProfile(Nothing), "", True))
            Assert.True(engine.CreateRecorders(True))
            ' The device found for music content is cast to MediaRecorderAudio, and the cast
            ' throws if it is of another type.
            Dim recorder = DirectCast(engine.MediaRecorders.GetAvailableDevice(MediaItem.ContentTypesEnum.Music), MediaRecorderAudio)
            Dim recorded As MediaRecorderAudio.RecorderEventArgs = Nothing
            ' Only the eRecorded event is kept. Its item carries the id, content type and length
            ' that the last assertions check.
            AddHandler engine.RecorderActionEvent, Sub(s, device, e) If e.Action = MediaRecorderAudio.RecorderEventArgs.ActionEnum.eRecorded Then recorded = e
            Dim fileName = Path.Combine(Path.GetTempPath(), $"recording-{Guid.NewGuid():N}.wav")

            Assert.True(recorder.RecordItem(New MediaItem(12, "Recording", TimeSpan.Zero),
                                            New AudioRecorderBase.RecordFileParams With {.Filename = fileName, .StartMode = AudioRecorderBase.RecordFileParams.StartModeEnum.Immediately},
                                            MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto))
            Assert.Equal(MediaDeviceBase.StatusEnum.Recording, recorder.Status)
            ' Two seconds of recording in real time. The asserted window of 1.8 to 2.3 s leaves
            ' room for delay in starting and stopping around this sleep.
            Thread.Sleep(2000)
            Assert.True(recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto))

            Assert.Equal(MediaDeviceBase.StatusBaseEnum.Idle, recorder.Status)
            Assert.Equal(12, recorded.MediaItem.MediaId)
            Assert.Equal(MediaItem.ContentTypesEnum.MusicTrak, recorded.MediaItem.ContentType)
            Assert.InRange(recorded.MediaItem.TotalLength.TotalSeconds, 1.8, 2.3)
            ' The length reported in the event must equal the length read from the saved file,
            ' which ties the event to what was written to disk.
            Assert.Equal(recorded.MediaItem.TotalLength, Multimedia5.ReadAudioFileLength(fileName))
        Finally
            ' Runs even when an assertion fails, so the engine's devices are always shut down.
            engine.TerminatePlayers()
        End Try
    End Sub

End Class

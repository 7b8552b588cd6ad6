Imports System.IO

''' <summary>
''' Empty audio files made in a format.
''' </summary>
Public Class Multimedia5SharedTests

    ''' <summary>
    ''' An empty file is created in the given format, and reading it back must show that format and
    ''' a length of zero.
    ''' </summary>
    <Fact>
    Public Sub AnEmptyWaveFileIsMadeInTheFormat()
        Dim fileName = Path.Combine(Path.GetTempPath(), $"empty-{Guid.NewGuid():N}.wav")
        Assert.True(CreateAudioFile(fileName, New AudioFormat With {.SampleRate = 44100, .Channels = 1}, True))
        Dim header = File.ReadAllBytes(fileName)
        ' In the standard 44-byte WAV header, offset 22 holds the 16-bit channel count and offset
        ' 24 holds the 32-bit sample rate.
        Assert.Equal(1, BitConverter.ToInt16(header, 22))
        Assert.Equal(44100, BitConverter.ToInt32(header, 24))
        Assert.Equal(TimeSpan.Zero, ReadAudioFileLength(fileName))
    End Sub

End Class

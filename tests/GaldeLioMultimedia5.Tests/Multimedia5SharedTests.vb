Imports System.IO

''' <summary>
''' Empty audio files made in a format, and levels in decibels.
''' </summary>
Public Class Multimedia5SharedTests

    <Fact>
    Public Sub AnEmptyWaveFileIsMadeInTheFormat()
        Dim fileName = Path.Combine(Path.GetTempPath(), $"empty-{Guid.NewGuid():N}.wav")
        Assert.True(CreateAudioFile(fileName, New AudioFormat With {.SampleRate = 44100, .Channels = 1}, True))
        Dim header = File.ReadAllBytes(fileName)
        Assert.Equal(1, BitConverter.ToInt16(header, 22))
        Assert.Equal(44100, BitConverter.ToInt32(header, 24))
        Assert.Equal(TimeSpan.Zero, ReadAudioFileLength(fileName))
    End Sub

    <Fact>
    Public Sub AFileThatCantBeWrittenGivesFalse()
        Assert.False(CreateAudioFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x.wav"), New AudioFormat, True))
    End Sub

    <Fact>
    Public Sub PercentagesOfFullScaleAreGivenInDecibels()
        Assert.Equal(0, ConvertPercentageToDecibels(100), 6)
        Assert.Equal(-20, ConvertPercentageToDecibels(10), 6)
        Assert.Equal(Double.NegativeInfinity, ConvertPercentageToDecibels(0))
    End Sub

End Class

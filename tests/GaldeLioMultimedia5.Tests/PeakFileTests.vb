Imports System.IO

''' <summary>
''' Peak files made from a WAV file whose peaks are known.
''' </summary>
Public Class PeakFileTests

    ''' <summary>
    ''' One second of 48 kHz stereo: the left channel swings ±1000 for the first half second and
    ''' ±20000 for the second, the right channel ±5000 throughout.
    ''' </summary>
    Private Shared Function NewKnownWaveFile() As String
        ' A GUID in the temporary name keeps test runs from writing to the same file.
        Dim fileName = Path.Combine(Path.GetTempPath(), $"peaks-{Guid.NewGuid():N}.wav")
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size counts the 36 header bytes after this field plus the data: 48000
            ' frames of 4 bytes each, two 16-bit channels.
            writer.Write(36 + 48000 * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(1S)
            writer.Write(2S)
            writer.Write(48000)
            ' The byte rate is 48000 frames × 4 bytes. The block align of 4 and the 16 bits per
            ' sample that follow describe the same frame layout.
            writer.Write(48000 * 4)
            writer.Write(4S)
            writer.Write(16S)
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(48000 * 4)
            ' Flipping the sign on every frame keeps each frame's absolute value at its amplitude.
            ' Any window's peak is therefore exactly 1000 or 20000 on the left and 5000 on the
            ' right.
            For frame = 0 To 47999
                Dim sign As Short = If(frame Mod 2 = 0, 1S, -1S)
                writer.Write(CShort(sign * If(frame < 24000, 1000, 20000)))
                writer.Write(CShort(sign * 5000))
            Next
        End Using
        Return fileName
    End Function

    <Fact>
    Public Sub APeakFileMadeFromAWaveFileHoldsItsPeaks()
        Dim audio = NewKnownWaveFile()
        ' ScanAudioFile writes the peak file that GetPeakFilename names. ReadAudioPeakFile then
        ' finds it again from the audio file's name.
        Assert.Equal(PeakFile.PeakFileErrorEnum.None, New PeakFile().ScanAudioFile(audio, "", True))
        Assert.True(File.Exists(PeakFile.GetPeakFilename(audio)))

        Dim peaks As New PeakFile
        Assert.Equal(PeakFile.PeakFileErrorEnum.None, peaks.ReadAudioPeakFile(audio))
        Assert.Equal(48000, peaks.CurrentHeader.AudioNumberSamples)
        Assert.Equal(2, peaks.CurrentHeader.Channels)
        ' With 100 peaks over 48000 frames, each peak covers 480 frames. Peak 49 ends at frame
        ' 23999 and peak 50 starts at 24000, so the two lie on either side of the point where the
        ' left amplitude rises.
        Assert.Equal(100, peaks.CurrentHeader.NumberPeaks)
        ' Each peak is an array of per-channel maxima, left then right.
        Assert.Equal({1000S, 5000S}, peaks.Peaks(0))
        Assert.Equal({1000S, 5000S}, peaks.Peaks(49))
        Assert.Equal({20000S, 5000S}, peaks.Peaks(50))
        Assert.Equal({20000S, 5000S}, peaks.Peaks(99))
    End Sub

End Class

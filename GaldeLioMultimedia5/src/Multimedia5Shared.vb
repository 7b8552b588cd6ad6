''' <summary>
''' Helpers on audio files for the library's callers.
''' </summary>
Public Module Multimedia5Shared

    ''' <summary>
    ''' The length of the audio in the file (read by ffmpeg when it isn't 16-bit PCM WAV).
    ''' </summary>
    Public Function ReadAudioFileLength(fileName As String) As TimeSpan
        Using audio As New WaveFile(fileName)
            Return audio.Duration
        End Using
    End Function

    ''' <summary>
    ''' Writes an audio file of no length in the format: a 16-bit PCM WAV, converted by ffmpeg
    ''' when the format is another; False when it can't be written.
    ''' </summary>
    Public Function CreateAudioFile(fileName As String, format As AudioFormat, silentMode As Boolean) As Boolean
        Dim wavName = If(format.FormatType = AudioFormat.FormatTypeEnum.WAV, fileName, IO.Path.Combine(IO.Path.GetTempPath(), $"GaldeLioMultimedia5-{Guid.NewGuid():N}.wav"))
        Try
            Using writer As New IO.BinaryWriter(IO.File.Create(wavName))
                writer.Write("RIFF".ToCharArray()) : writer.Write(36) : writer.Write("WAVEfmt ".ToCharArray()) : writer.Write(16) : writer.Write(1S)
                writer.Write(CShort(format.Channels)) : writer.Write(format.SampleRate) : writer.Write(format.SampleRate * format.Channels * 2)
                writer.Write(CShort(format.Channels * 2)) : writer.Write(16S) : writer.Write("data".ToCharArray()) : writer.Write(0)
            End Using
            If wavName <> fileName Then ConvertAudioFile(wavName, fileName, If(format.BitRate > 0, $"-b:a {format.BitRate}k", ""))
            Return True
        Catch ex As Exception
            If Not silentMode Then Trace.TraceError($"Creating the audio file '{fileName}': {ex.Message}")
            Return False
        Finally
            If wavName <> fileName Then IO.File.Delete(wavName)
        End Try
    End Function

End Module

''' <summary>
''' Audio sums and file dialog filters.
''' </summary>
Public Module MultimediaApi

    ''' <summary>
    ''' The level in dB of a percentage of full scale (100% is 0 dB, 0% minus infinity).
    ''' </summary>
    Public Function ConvertPercentageToDecibels(percentage As Double) As Double
        Return 20 * Math.Log10(percentage / 100)
    End Function

    ''' <summary>
    ''' A file dialog filter for the format ("MP3 files (*.mp3)|*.mp3"), ended by the separator.
    ''' </summary>
    Public Function GetFormatFilter(formatType As AudioFormat.FormatTypeEnum, separator As String) As String
        Dim extension = AudioFormat.GetAudioFileExtension(formatType)
        Return $"{formatType} files (*{extension})|*{extension}{separator}"
    End Function

End Module

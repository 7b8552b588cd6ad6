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

End Module

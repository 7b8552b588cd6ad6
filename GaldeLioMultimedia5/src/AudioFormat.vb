''' <summary>
''' The format of an audio file. Only declared so far, in the forms the utility's (008) media
''' export calls it: that action is a later piece of work, and until then reading the format
''' from a file name throws NotImplementedException.
''' </summary>
Public Class AudioFormat

    Public Enum FormatTypeEnum
        WAV
        MP3
        TWOLAME
    End Enum

    Public Property FormatType As FormatTypeEnum
    Public Property BitRate As Integer

    Public Shared Function GetAudioFormatTypeFromFileExtension(fileName As String) As FormatTypeEnum
        Throw New NotImplementedException()
    End Function

End Class

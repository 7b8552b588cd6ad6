''' <summary>
''' The format of an audio file.
''' </summary>
Public Class AudioFormat

    ''' <summary>
    ''' TWOLAME is MPEG audio layer II (".mp2") as the TwoLAME encoder writes it. Unknown is no
    ''' audio format: that of a file whose extension names none.
    ''' </summary>
    Public Enum FormatTypeEnum
        WAV
        MP3
        TWOLAME
        Ogg
        WMA
        ''' <summary>Not a file format: a chooser given it starts at the format already set.</summary>
        MusicTrak = 5
        Unknown = -1
    End Enum

    ''' <summary>
    ''' The parts of the format chooser shown: the format type, its quality (bit rate, sample rate, channels), or both.
    ''' </summary>
    <Flags>
    Public Enum FormatChooserSectionEnum
        FormatType = 1
        Quality = 2
        All = 3
    End Enum

    ''' <summary>
    ''' The sample coding of a WAV file.
    ''' </summary>
    Public Enum WavFormatTagsEnum
        PCM = 1
    End Enum

    Friend Shared ReadOnly _FileExtensions As New Dictionary(Of String, FormatTypeEnum)(StringComparer.OrdinalIgnoreCase) From {
        {".wav", FormatTypeEnum.WAV}, {".mp3", FormatTypeEnum.MP3}, {".mp2", FormatTypeEnum.TWOLAME}, {".ogg", FormatTypeEnum.Ogg}, {".wma", FormatTypeEnum.WMA}}

    Public Property FormatType As FormatTypeEnum
    ''' <summary>
    ''' In kbit/s, for the compressed formats; 0 leaves it to the encoder. A WAV file's rate
    ''' follows from its samples, so WAV takes none.
    ''' </summary>
    Public Property BitRate As Integer

    ''' <summary>
    ''' Samples a second of each channel.
    ''' </summary>
    Public Property SampleRate As Integer = 48000

    Public Property Channels As Integer = 2

    Public Property WavFormatTag As WavFormatTagsEnum = WavFormatTagsEnum.PCM

    ''' <summary>
    ''' The format that the file name's extension names, Unknown for any other.
    ''' </summary>
    Public Shared Function GetAudioFormatTypeFromFileExtension(fileName As String) As FormatTypeEnum
        Dim result As FormatTypeEnum = FormatTypeEnum.Unknown
        Return If(_FileExtensions.TryGetValue(IO.Path.GetExtension(If(fileName, "")), result), result, FormatTypeEnum.Unknown)
    End Function

    ''' <summary>
    ''' The file extension (with its dot) of a format; "" for Unknown.
    ''' </summary>
    Public Shared Function GetAudioFileExtension(formatType As FormatTypeEnum) As String
        Return If(_FileExtensions.FirstOrDefault(Function(e) e.Value = formatType).Key, "")
    End Function

    Public Sub CopyFrom(source As AudioFormat)
        FormatType = source.FormatType
        BitRate = source.BitRate
        SampleRate = source.SampleRate
        Channels = source.Channels
        WavFormatTag = source.WavFormatTag
    End Sub

    ''' <summary>
    ''' Lets the user choose the format (a dialog over owner, a WPF window), starting at initialType when it is a file format.
    ''' </summary>
    ''' <returns>False, the format unchanged, when the user cancels.</returns>
    Public Function ShowFormatChooser(owner As Object, initialType As FormatTypeEnum, sections As FormatChooserSectionEnum) As Boolean
        Dim chosen = GetCopy()
        If _FileExtensions.ContainsValue(initialType) Then chosen.FormatType = initialType
        If Not FormatChooserWindow.Choose(owner, chosen, sections) Then Return False
        CopyFrom(chosen)
        Return True
    End Function

    Public Function GetCopy() As AudioFormat
        Dim result As New AudioFormat
        result.CopyFrom(Me)
        Return result
    End Function

End Class

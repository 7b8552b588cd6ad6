Imports System.IO

''' <summary>
''' Copies audio files, converted to the destination's format (from its extension), optionally
''' normalised and with the silence at the top cut; and finds where an item's audio fades out
''' (AutoFindExtro). The events let the caller show progress and cancel.
''' </summary>
Public Class CopyAudioFile

    Public Enum CopyResultEnum
        Success = 0
        ErrorSourceNotFound = 1
        ErrorAccessTempFolder = 2
        ErrorReadingSource = 3
        ErrorWritingDestination = 4
        Cancelled = 5
    End Enum

    Public Enum NormaliseModeEnum
        ''' <summary>
        ''' The loudest sample is brought to NormalisePercentage of full scale.
        ''' </summary>
        PeakNormalise = 0
        ''' <summary>
        ''' The average (RMS) level is brought to NormalisePercentage of a full-scale sine's.
        ''' </summary>
        RMSNormalise = 1
    End Enum

    ''' <summary>
    ''' How the destination file is written.
    ''' </summary>
    Public Class CopyAudioFileParams
        Public Property DestFileAttributes As FileAttributes = FileAttributes.Normal
    End Class

    Public Event AddAudioStartEvent(ByRef cancel As Boolean)
    Public Event AddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
    Public Event AddAudioEndEvent()
    Public Event ScanAudioStartEvent(ByRef cancel As Boolean)
    Public Event ScanAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)

    ''' <summary>
    ''' What is being done, for the caller's progress display.
    ''' </summary>
    Public Property CopyDescription As String = ""

    Public Property Normalise As Boolean

    Public Property NormalisationMode As NormaliseModeEnum = NormaliseModeEnum.PeakNormalise

    Public Property NormalisePercentage As Double = 100

    ''' <summary>
    ''' Cuts the silence (below -60 dB) at the top of the audio.
    ''' </summary>
    Public Property AutoTop As Boolean

    ''' <summary>
    ''' Copies source to destination, converting it to the destination's format. silentMode is
    ''' kept for the callers; errors are returned, never shown.
    ''' </summary>
    Public Function CopyAudioFile(source As String, destination As String, params As CopyAudioFileParams, silentMode As Boolean) As CopyResultEnum
        If Not File.Exists(source) Then Return CopyResultEnum.ErrorSourceNotFound
        Dim cancel As Boolean
        RaiseEvent AddAudioStartEvent(cancel)
        If cancel Then Return CopyResultEnum.Cancelled
        Dim filters As New List(Of String)
        If AutoTop Then filters.Add("silenceremove=start_periods=1:start_threshold=-60dB")
        If Normalise Then
            Dim level As Double
            Dim result = ScanLevel(source, NormalisationMode = NormaliseModeEnum.RMSNormalise, level)
            If result <> CopyResultEnum.Success Then Return result
            ' A full-scale sine's RMS is 1/sqrt(2) of full scale.
            Dim target = NormalisePercentage / 100 * If(NormalisationMode = NormaliseModeEnum.RMSNormalise, Math.Sqrt(0.5), 1)
            If level > 0 Then filters.Add(FormattableString.Invariant($"volume={target / level:0.######}"))
        End If
        RaiseEvent AddAudioProgressEvent(50, cancel)
        If cancel Then Return CopyResultEnum.Cancelled
        Try
            Dim sameFormat = AudioFormat.GetAudioFormatTypeFromFileExtension(source) = AudioFormat.GetAudioFormatTypeFromFileExtension(destination)
            If filters.Count = 0 AndAlso sameFormat Then
                File.Copy(source, destination, True)
            Else
                Dim options = If(filters.Count = 0, "", $"-af ""{String.Join(",", filters)}"" ")
                If AudioFormat.GetAudioFormatTypeFromFileExtension(destination) = AudioFormat.FormatTypeEnum.WAV Then options &= "-codec:a pcm_s16le"
                ConvertAudioFile(source, destination, options)
            End If
            If params IsNot Nothing Then File.SetAttributes(destination, params.DestFileAttributes)
        Catch ex As Exception
            Return CopyResultEnum.ErrorWritingDestination
        End Try
        RaiseEvent AddAudioProgressEvent(100, cancel)
        RaiseEvent AddAudioEndEvent()
        Return CopyResultEnum.Success
    End Function

    ''' <summary>
    ''' Finds where the audio before audioEnd fades out: the end of the last 10 ms whose level is
    ''' at or above thresholdPercent of the loudest. extroStart is zero when the audio never
    ''' falls below it.
    ''' </summary>
    Public Function AutoFindExtro(fileName As String, audioEnd As TimeSpan, thresholdPercent As Single, ByRef extroStart As TimeSpan) As CopyResultEnum
        extroStart = TimeSpan.Zero
        If Not File.Exists(fileName) Then Return CopyResultEnum.ErrorSourceNotFound
        Dim cancel As Boolean
        RaiseEvent ScanAudioStartEvent(cancel)
        If cancel Then Return CopyResultEnum.Cancelled
        Try
            Using audio As New WaveFile(fileName)
                Dim lastFrame = If(audioEnd > TimeSpan.Zero, audio.FrameOf(audioEnd), audio.Frames)
                Dim block = Math.Max(1, audio.SampleRate \ 100)
                Dim levels As New List(Of Integer)
                For frame As Long = 0 To lastFrame - 1 Step block
                    levels.Add(audio.ReadPeaks(frame, CInt(Math.Min(block, lastFrame - frame))).Max())
                    If levels.Count Mod 500 = 0 Then
                        RaiseEvent ScanAudioProgressEvent(CSng(100 * frame / lastFrame), cancel)
                        If cancel Then Return CopyResultEnum.Cancelled
                    End If
                Next
                If levels.Count = 0 Then Return CopyResultEnum.Success
                Dim threshold = levels.Max() * thresholdPercent / 100
                Dim lastLoud = levels.FindLastIndex(Function(l) l >= threshold)
                If lastLoud >= 0 AndAlso lastLoud < levels.Count - 1 Then extroStart = audio.TimeOf(CLng(lastLoud + 1) * block)
            End Using
        Catch ex As IOException
            Return CopyResultEnum.ErrorReadingSource
        Catch ex As InvalidDataException
            Return CopyResultEnum.ErrorReadingSource
        End Try
        RaiseEvent ScanAudioProgressEvent(100, cancel)
        Return CopyResultEnum.Success
    End Function

    ''' <summary>
    ''' The audio's peak (or RMS) level, 0 to 1 of full scale.
    ''' </summary>
    Private Function ScanLevel(fileName As String, rms As Boolean, ByRef level As Double) As CopyResultEnum
        Dim cancel As Boolean
        RaiseEvent ScanAudioStartEvent(cancel)
        If cancel Then Return CopyResultEnum.Cancelled
        Try
            Using audio As New WaveFile(fileName)
                Dim sumSquares As Double
                Dim peak As Integer
                Dim block = Math.Max(1, audio.SampleRate \ 100)
                For frame As Long = 0 To audio.Frames - 1 Step block
                    peak = Math.Max(peak, audio.ReadPeaks(frame, CInt(Math.Min(block, audio.Frames - frame)), sumSquares).Max())
                Next
                level = If(rms, Math.Sqrt(sumSquares / Math.Max(1, audio.Frames * audio.Channels)), peak) / 32768
            End Using
        Catch ex As IOException
            Return CopyResultEnum.ErrorReadingSource
        End Try
        RaiseEvent ScanAudioProgressEvent(100, cancel)
        Return CopyResultEnum.Success
    End Function

End Class

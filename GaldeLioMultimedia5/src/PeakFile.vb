Imports System.IO

''' <summary>
''' The peaks of an audio file's waveform: for each 10 ms of audio, the largest absolute sample of
''' each channel. Made by scanning the audio (ScanAudioFile) and kept in a peak file beside it
''' (GetPeakFilename), from which ReadAudioPeakFile reads them again.
''' </summary>
Public Class PeakFile

    Public Enum PeakFileErrorEnum
        None = 0
        AudioFileNotFound = 1
        PeakFileNotFound = 2
        InvalidPeakFile = 3
        ErrorReadingAudio = 4
        ErrorWritingPeakFile = 5
    End Enum

    ''' <summary>
    ''' What a peak file says of its audio and its peaks.
    ''' </summary>
    Public Class PeakFileHeader
        Public Property SampleRate As Integer
        Public Property Channels As Integer
        ''' <summary>
        ''' How many samples each channel of the audio has.
        ''' </summary>
        Public Property AudioNumberSamples As Long
        ''' <summary>
        ''' How many audio samples each peak covers.
        ''' </summary>
        Public Property SamplesPerPeak As Integer
        Public Property NumberPeaks As Integer
    End Class

    Private Const Signature As String = "GLPK"
    Private Const Version As Integer = 1

    Public Property CurrentHeader As New PeakFileHeader

    ''' <summary>
    ''' The peaks, one array (a value 0 to 32767 per channel) for each SamplesPerPeak samples.
    ''' </summary>
    Public Property Peaks As New List(Of Short())

    Public Property LastErrorDescription As String = ""

    Public Property Scanning As Boolean

    ''' <summary>
    ''' The peak file of an audio file: beside it, with the extension ".pk".
    ''' </summary>
    Public Shared Function GetPeakFilename(audioFilename As String) As String
        If String.IsNullOrEmpty(audioFilename) Then Return ""
        Return Path.ChangeExtension(audioFilename, ".pk")
    End Function

    ''' <summary>
    ''' Reads the peaks from the audio file's peak file.
    ''' </summary>
    Public Function ReadAudioPeakFile(audioFilename As String) As PeakFileErrorEnum
        Dim peakFilename = GetPeakFilename(audioFilename)
        If Not File.Exists(peakFilename) Then Return Fail(PeakFileErrorEnum.PeakFileNotFound, $"the peak file '{peakFilename}' was not found")
        Try
            Using reader As New BinaryReader(File.OpenRead(peakFilename))
                If New String(reader.ReadChars(4)) <> Signature OrElse reader.ReadInt32() <> Version Then Return Fail(PeakFileErrorEnum.InvalidPeakFile, $"'{peakFilename}' is not a peak file")
                Dim header As New PeakFileHeader With {.SampleRate = reader.ReadInt32(), .Channels = reader.ReadInt32(), .AudioNumberSamples = reader.ReadInt64(),
                                                       .SamplesPerPeak = reader.ReadInt32(), .NumberPeaks = reader.ReadInt32()}
                Dim newPeaks As New List(Of Short())
                For i = 1 To header.NumberPeaks
                    Dim peak(header.Channels - 1) As Short
                    For channel = 0 To header.Channels - 1
                        peak(channel) = reader.ReadInt16()
                    Next
                    newPeaks.Add(peak)
                Next
                CurrentHeader = header
                Peaks = newPeaks
            End Using
            LastErrorDescription = ""
            Return PeakFileErrorEnum.None
        Catch ex As EndOfStreamException
            Return Fail(PeakFileErrorEnum.InvalidPeakFile, $"the peak file '{peakFilename}' is cut short")
        End Try
    End Function

    ''' <summary>
    ''' Scans the audio file for its peaks and, when writePeakFile is set, saves them in
    ''' peakFilename (the audio's own peak file when that is empty). progress gets the percentage
    ''' scanned.
    ''' </summary>
    Public Function ScanAudioFile(audioFilename As String, peakFilename As String, writePeakFile As Boolean, Optional progress As IProgress(Of Double) = Nothing) As PeakFileErrorEnum
        If Not File.Exists(audioFilename) Then Return Fail(PeakFileErrorEnum.AudioFileNotFound, $"the audio file '{audioFilename}' was not found")
        Scanning = True
        Try
            Using audio As New WaveFile(audioFilename)
                Dim header As New PeakFileHeader With {.SampleRate = audio.SampleRate, .Channels = audio.Channels, .AudioNumberSamples = audio.Frames,
                                                       .SamplesPerPeak = Math.Max(1, audio.SampleRate \ 100)}
                Dim newPeaks As New List(Of Short())
                For frame As Long = 0 To audio.Frames - 1 Step header.SamplesPerPeak
                    newPeaks.Add(audio.ReadPeaks(frame, CInt(Math.Min(header.SamplesPerPeak, audio.Frames - frame))))
                    If newPeaks.Count Mod 1000 = 0 Then progress?.Report(100.0 * frame / audio.Frames)
                Next
                header.NumberPeaks = newPeaks.Count
                CurrentHeader = header
                Peaks = newPeaks
            End Using
            progress?.Report(100)
        Catch ex As Exception
            Return Fail(PeakFileErrorEnum.ErrorReadingAudio, ex.Message)
        Finally
            Scanning = False
        End Try
        If writePeakFile Then
            If String.IsNullOrEmpty(peakFilename) Then peakFilename = GetPeakFilename(audioFilename)
            Try
                Using writer As New BinaryWriter(File.Create(peakFilename))
                    writer.Write(Signature.ToCharArray())
                    writer.Write(Version)
                    With CurrentHeader
                        writer.Write(.SampleRate) : writer.Write(.Channels) : writer.Write(.AudioNumberSamples)
                        writer.Write(.SamplesPerPeak) : writer.Write(.NumberPeaks)
                    End With
                    For Each peak In Peaks
                        For Each value In peak
                            writer.Write(value)
                        Next
                    Next
                End Using
            Catch ex As Exception
                Return Fail(PeakFileErrorEnum.ErrorWritingPeakFile, ex.Message)
            End Try
        End If
        LastErrorDescription = ""
        Return PeakFileErrorEnum.None
    End Function

    Private Function Fail(result As PeakFileErrorEnum, description As String) As PeakFileErrorEnum
        LastErrorDescription = description
        Return result
    End Function

End Class

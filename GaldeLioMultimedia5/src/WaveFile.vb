Imports System.IO

''' <summary>
''' The 16-bit PCM samples of an audio file. A file of another format (or a WAV file of another
''' coding) is first converted by ffmpeg into a temporary WAV file.
''' </summary>
Friend Class WaveFile
    Implements IDisposable

    Public Property SampleRate As Integer
    Public Property Channels As Integer
    ''' <summary>
    ''' How many samples each channel has.
    ''' </summary>
    Public Property Frames As Long

    Private ReadOnly _Reader As BinaryReader
    Private ReadOnly _TempFile As String

    Public Sub New(fileName As String)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException($"The audio file '{fileName}' was not found", fileName)
        If Not ReadHeader(fileName) Then
            _TempFile = Path.Combine(Path.GetTempPath(), $"GaldeLioMultimedia5-{Guid.NewGuid():N}.wav")
            ConvertAudioFile(fileName, _TempFile, "-codec:a pcm_s16le -f wav")
            If Not ReadHeader(_TempFile) Then Throw New InvalidDataException($"'{fileName}' could not be read as audio")
        End If
        _Reader = New BinaryReader(File.Open(If(_TempFile, fileName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        _Reader.BaseStream.Position = _DataOffset
    End Sub

    Private _DataOffset As Long

    ''' <summary>
    ''' Reads the fmt and data chunks; False unless the file is 16-bit PCM WAV.
    ''' </summary>
    Private Function ReadHeader(fileName As String) As Boolean
        Using reader As New BinaryReader(File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            If reader.BaseStream.Length < 12 OrElse New String(reader.ReadChars(4)) <> "RIFF" Then Return False
            reader.ReadInt32()
            If New String(reader.ReadChars(4)) <> "WAVE" Then Return False
            Dim formatTag, bits As Integer
            Do While reader.BaseStream.Position + 8 <= reader.BaseStream.Length
                Dim id As New String(reader.ReadChars(4))
                Dim size As Long = reader.ReadUInt32()
                Dim chunkEnd = reader.BaseStream.Position + size + (size And 1)
                If id = "fmt " Then
                    formatTag = reader.ReadUInt16()
                    _Channels = reader.ReadUInt16()
                    _SampleRate = reader.ReadInt32()
                    reader.ReadInt32()
                    reader.ReadUInt16()
                    bits = reader.ReadUInt16()
                ElseIf id = "data" Then
                    _DataOffset = reader.BaseStream.Position
                    ' A recording still being written may say less (or more) than it holds.
                    Dim available = reader.BaseStream.Length - _DataOffset
                    _Frames = If(_Channels > 0, Math.Min(If(size = 0, available, size), available) \ (2 * _Channels), 0)
                    Exit Do
                End If
                reader.BaseStream.Position = chunkEnd
            Loop
            Return (formatTag = 1 OrElse formatTag = &HFFFE) AndAlso bits = 16 AndAlso _DataOffset > 0
        End Using
    End Function

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return TimeSpan.FromTicks(Frames * TimeSpan.TicksPerSecond \ SampleRate)
        End Get
    End Property

    Public Function FrameOf(position As TimeSpan) As Long
        Return Math.Max(0, Math.Min(Frames, position.Ticks * SampleRate \ TimeSpan.TicksPerSecond))
    End Function

    Public Function TimeOf(frame As Long) As TimeSpan
        Return TimeSpan.FromTicks(frame * TimeSpan.TicksPerSecond \ SampleRate)
    End Function

    ''' <summary>
    ''' The largest absolute sample of each channel over the next count frames; sumSquares has the
    ''' squares of those samples added.
    ''' </summary>
    Public Function ReadPeaks(fromFrame As Long, count As Integer, Optional ByRef sumSquares As Double = 0) As Short()
        _Reader.BaseStream.Position = _DataOffset + fromFrame * 2 * Channels
        Dim bytes = _Reader.ReadBytes(count * 2 * Channels)
        Dim peaks(Channels - 1) As Short
        For i = 0 To bytes.Length \ 2 - 1
            Dim sample = Math.Min(32767, Math.Abs(CInt(BitConverter.ToInt16(bytes, i * 2))))
            sumSquares += CDbl(sample) * sample
            If sample > peaks(i Mod Channels) Then peaks(i Mod Channels) = CShort(sample)
        Next
        Return peaks
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Reader?.Dispose()
        If _TempFile IsNot Nothing AndAlso File.Exists(_TempFile) Then File.Delete(_TempFile)
    End Sub

End Class

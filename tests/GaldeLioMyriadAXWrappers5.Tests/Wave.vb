''' <summary>
''' 16-bit stereo WAV files for the tests: a tone written, and the samples of a file the editor saved
''' (44-byte header) read back.
''' </summary>
Friend Module Wave

    Public Const Rate As Integer = 44100

    Public Function TempPath(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' A 440 Hz tone at half of full scale on both channels.
    ''' </summary>
    Public Function WriteTone(seconds As Double) As String
        Dim fileName As String = TempPath(".wav")
        Dim frames As Integer = CInt(seconds * Rate)
        Using writer As New BinaryWriter(File.Create(fileName))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + frames * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(1S)
            writer.Write(2S)
            writer.Write(Rate)
            writer.Write(Rate * 4)
            writer.Write(4S)
            writer.Write(16S)
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(frames * 4)
            For frame As Integer = 0 To frames - 1
                Dim sample As Short = CShort(16384 * Math.Sin(2 * Math.PI * 440 * frame / Rate))
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' The left channel's samples.
    ''' </summary>
    Public Function ReadLeft(fileName As String) As Short()
        Dim bytes As Byte() = File.ReadAllBytes(fileName)
        Dim result((bytes.Length - 44) \ 4 - 1) As Short
        For frame As Integer = 0 To result.Length - 1
            result(frame) = BitConverter.ToInt16(bytes, 44 + frame * 4)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The peak of the samples from one time to another, in seconds.
    ''' </summary>
    Public Function Peak(samples As Short(), fromSeconds As Double, toSeconds As Double) As Integer
        Return Enumerable.Range(CInt(fromSeconds * Rate), CInt((toSeconds - fromSeconds) * Rate)).Max(Function(i) Math.Abs(CInt(samples(i))))
    End Function

End Module

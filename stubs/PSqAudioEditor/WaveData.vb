' Stand-in for the ActiveX audio editor's file reading and writing (part of PSqAUDIOEDITOR2Lib): WAV files of
' integer PCM (8 to 32 bits) or 32-bit float read, and integer PCM written, here; any other file read, and
' MP3, MP2 and Ogg Vorbis written, through ffmpeg, which must be on the PATH.
Imports System.IO
Imports System.Text

Namespace PSqAUDIOEDITOR2Lib

    ''' <summary>
    ''' Interleaved samples from -1 to 1, with their format.
    ''' </summary>
    Friend Class Pcm

        Public Samples As Single()
        Public Rate, Channels As Integer
        Public Bits As Integer = 16

        ''' <summary>
        ''' The samples at another rate (read between the samples either side) and channel count
        ''' (more channels repeat these; fewer take the mean of those they stand for).
        ''' </summary>
        Public Function ConvertTo(newRate As Integer, newChannels As Integer) As Single()
            Dim frames As Integer = Samples.Length \ Channels
            Dim result(CInt(CLng(frames) * newRate \ Rate) * newChannels - 1) As Single
            For i As Integer = 0 To result.Length - 1
                Dim position As Double = (i \ newChannels) * CDbl(Rate) / newRate, channel As Integer = i Mod newChannels
                Dim frame As Integer = CInt(Math.Floor(position)), t As Double = position - frame, sum As Double = 0, count As Integer = 0
                For source As Integer = 0 To Channels - 1
                    If If(newChannels < Channels, source Mod newChannels = channel, source = channel Mod Channels) Then
                        sum += Samples(frame * Channels + source) * (1 - t) + Samples(Math.Min(frames - 1, frame + 1) * Channels + source) * t
                        count += 1
                    End If
                Next
                result(i) = CSng(sum / count)
            Next
            Return result
        End Function

    End Class

    Friend Module WaveData

        ''' <summary>
        ''' Reads an audio file, through ffmpeg unless it is a WAV file of PCM this reads.
        ''' </summary>
        Public Function Read(fileName As String) As Pcm
            Dim result As Pcm = ReadWave(fileName)
            If result IsNot Nothing Then Return result
            Dim decoded As String = TempWave()
            Try
                RunFfmpeg($"-i ""{fileName}"" -vn -c:a pcm_s16le -f wav ""{decoded}""")
                Return ReadWave(decoded)
            Finally
                File.Delete(decoded)
            End Try
        End Function

        Private Function ReadWave(fileName As String) As Pcm
            Using reader As New BinaryReader(File.OpenRead(fileName))
                Dim header As String = Encoding.ASCII.GetString(reader.ReadBytes(12))
                If header.Length < 12 OrElse header.Substring(0, 4) <> "RIFF" OrElse header.Substring(8) <> "WAVE" Then Return Nothing
                Dim tag As Integer, result As New Pcm
                Do While reader.BaseStream.Length - reader.BaseStream.Position >= 8
                    Dim id As String = Encoding.ASCII.GetString(reader.ReadBytes(4)), size As Integer = reader.ReadInt32()
                    If id = "fmt " Then
                        Dim format As Byte() = reader.ReadBytes(size)
                        tag = BitConverter.ToUInt16(format, 0)
                        If tag = &HFFFE Then tag = BitConverter.ToUInt16(format, 24)
                        result.Channels = BitConverter.ToInt16(format, 2)
                        result.Rate = BitConverter.ToInt32(format, 4)
                        result.Bits = BitConverter.ToInt16(format, 14)
                    ElseIf id = "data" Then
                        If tag <> 1 AndAlso Not (tag = 3 AndAlso result.Bits = 32) Then Return Nothing
                        Dim data As Byte() = reader.ReadBytes(size), width As Integer = result.Bits \ 8
                        result.Samples = New Single(data.Length \ width - 1) {}
                        For i As Integer = 0 To result.Samples.Length - 1
                            If tag = 3 Then
                                result.Samples(i) = BitConverter.ToSingle(data, i * width)
                            Else
                                Dim value As Integer = 0
                                For k As Integer = 0 To width - 1
                                    value = value Or (CInt(data(i * width + k)) << (8 * k))
                                Next
                                value = If(width = 1, value - 128, (value << (32 - 8 * width)) >> (32 - 8 * width))
                                result.Samples(i) = CSng(value / 2 ^ (result.Bits - 1))
                            End If
                        Next
                        Return result
                    Else
                        reader.BaseStream.Seek(size + (size And 1), SeekOrigin.Current)
                    End If
                Loop
                Return Nothing
            End Using
        End Function

        ''' <summary>
        ''' Writes a WAV file of integer PCM at the audio's sample size.
        ''' </summary>
        Public Sub Write(fileName As String, audio As Pcm)
            Dim width As Integer = audio.Bits \ 8, full As Double = 2 ^ (audio.Bits - 1) - 1
            Using writer As New BinaryWriter(File.Create(fileName))
                writer.Write(Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36 + audio.Samples.Length * width)
                writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(1S)
                writer.Write(CShort(audio.Channels))
                writer.Write(audio.Rate)
                writer.Write(audio.Rate * audio.Channels * width)
                writer.Write(CShort(audio.Channels * width))
                writer.Write(CShort(audio.Bits))
                writer.Write(Encoding.ASCII.GetBytes("data"))
                writer.Write(audio.Samples.Length * width)
                For Each sample As Single In audio.Samples
                    Dim value As Integer = CInt(Math.Round(Math.Max(-1, Math.Min(1, sample)) * full)) + If(width = 1, 128, 0)
                    For k As Integer = 0 To width - 1
                        writer.Write(CByte((value >> (8 * k)) And &HFF))
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Writes MP3, MP2 or Ogg Vorbis at the bitrate (kbit/s; 0 leaves it to the encoder).
        ''' </summary>
        Public Sub Encode(fileName As String, audio As Pcm, format As FormatTypeConstants, bitrate As Integer)
            Dim encoder As String = If(format = FormatTypeConstants.qFormatMP3, "libmp3lame -f mp3",
                                       If(format = FormatTypeConstants.qFormatMP2, "mp2 -f mp2", "libvorbis -f ogg"))
            Dim wave As String = TempWave()
            Try
                Write(wave, New Pcm With {.Samples = audio.Samples, .Rate = audio.Rate, .Channels = audio.Channels})
                RunFfmpeg($"-i ""{wave}"" -c:a {encoder}{If(bitrate > 0, $" -b:a {bitrate}k", "")} ""{fileName}""")
            Finally
                File.Delete(wave)
            End Try
        End Sub

        Private Function TempWave() As String
            Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        End Function

        Private Sub RunFfmpeg(arguments As String)
            Dim info As New ProcessStartInfo("ffmpeg", "-nostdin -loglevel error -y " & arguments) With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
            Using ffmpeg As Process = Process.Start(info)
                Dim errors As String = ffmpeg.StandardError.ReadToEnd()
                ffmpeg.WaitForExit()
                If ffmpeg.ExitCode <> 0 Then Throw New IOException("ffmpeg: " & errors.Trim())
            End Using
        End Sub

    End Module

End Namespace

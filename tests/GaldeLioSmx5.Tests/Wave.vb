''' <summary>
''' WAV files for the tests: 16-bit PCM written from a function of frame and channel, read back as
''' samples, and a frame-number signal whose every frame tells where in the source it came from.
''' </summary>
Friend Module Wave

    ''' <summary>
    ''' Where the test files go.
    ''' </summary>
    Public Property Folder As String = Path.GetTempPath()

    Public Function TempPath(extension As String) As String
        Return Path.Combine(Folder, Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' Writes a WAV file; tags go into a LIST/INFO chunk.
    ''' </summary>
    Public Function WriteWav(channels As Integer, rate As Integer, frames As Integer, sample As Func(Of Integer, Integer, Short),
                             Optional tags As Dictionary(Of String, String) = Nothing) As String
        Dim fileName As String = TempPath(".wav")
        Dim info As New MemoryStream
        Using infoWriter As New BinaryWriter(info, Text.Encoding.ASCII, True)
            For Each tag In If(tags, New Dictionary(Of String, String))
                Dim value As Byte() = Text.Encoding.ASCII.GetBytes(tag.Value & ChrW(0))
                infoWriter.Write(Text.Encoding.ASCII.GetBytes(tag.Key))
                infoWriter.Write(value.Length)
                infoWriter.Write(value)
                If value.Length Mod 2 = 1 Then infoWriter.Write(CByte(0))
            Next
        End Using
        Using writer As New BinaryWriter(File.Create(fileName))
            Dim dataLength As Integer = frames * channels * 2
            Dim listLength As Integer = If(info.Length > 0, CInt(info.Length) + 12, 0)
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + listLength + dataLength)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(1S)
            writer.Write(CShort(channels))
            writer.Write(rate)
            writer.Write(rate * channels * 2)
            writer.Write(CShort(channels * 2))
            writer.Write(16S)
            If listLength > 0 Then
                writer.Write(Text.Encoding.ASCII.GetBytes("LIST"))
                writer.Write(CInt(info.Length) + 4)
                writer.Write(Text.Encoding.ASCII.GetBytes("INFO"))
                writer.Write(info.ToArray())
            End If
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(dataLength)
            For frame As Integer = 0 To frames - 1
                For channel As Integer = 0 To channels - 1
                    writer.Write(sample(frame, channel))
                Next
            Next
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' The samples of a WAV file the stand-in wrote (44-byte header), frame by frame; the file may
    ''' still be open for writing.
    ''' </summary>
    Public Function ReadWav(fileName As String, ByRef channels As Integer) As Short()()
        Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Dim bytes(CInt(stream.Length) - 1) As Byte
            stream.Read(bytes, 0, bytes.Length)
            channels = BitConverter.ToInt16(bytes, 22)
            Dim frameCount As Integer = (bytes.Length - 44) \ (channels * 2)
            Dim frames(frameCount - 1)() As Short
            For frame As Integer = 0 To frameCount - 1
                frames(frame) = New Short(channels - 1) {}
                For channel As Integer = 0 To channels - 1
                    frames(frame)(channel) = BitConverter.ToInt16(bytes, 44 + (frame * channels + channel) * 2)
                Next
            Next
            Return frames
        End Using
    End Function

    ''' <summary>
    ''' Stereo frame n carries n mod 30000 + 1 on the left and n \ 30000 + 1 on the right, so no frame
    ''' is silent.
    ''' </summary>
    Public Function FrameNumberSignal(frame As Integer, channel As Integer) As Short
        Return CShort(If(channel = 0, frame Mod 30000, frame \ 30000) + 1)
    End Function

    ''' <summary>
    ''' The source frame numbers of the played frames, skipping silence; left and right are the
    ''' channels of the pair that carries the signal.
    ''' </summary>
    Public Function PlayedFrameNumbers(frames As Short()(), Optional left As Integer = 0) As List(Of Integer)
        Return frames.Where(Function(f) f(left) <> 0).Select(Function(f) (f(left + 1) - 1) * 30000 + f(left) - 1).ToList()
    End Function

End Module

' Stand-in for a capture endpoint's audio: what a line input would hear. It is the WAV file (16-bit
' PCM) that the environment variable GALDELIO_STANDIN_CAPTURE_WAV names, or else a 440 Hz tone,
' read in real time and over and over (SourceReader.vb) while a recorder or a line-in player reads it.
Imports System.IO

Namespace MediaFoundation

    Friend NotInheritable Class CaptureSource

        Public Const SourceVariable As String = "GALDELIO_STANDIN_CAPTURE_WAV"

        ''' <summary>
        ''' A live source on the capture endpoint of that id.
        ''' </summary>
        Public Shared Function Create(endpointId As String) As WaveMediaSource
            Dim endpoint As CoreAudio.AudioEndpoint = New CoreAudio.MMDeviceEnumerator().Endpoints.FirstOrDefault(Function(e) e.Id = endpointId AndAlso e.Flow = CoreAudio.DataFlow.Capture)
            If endpoint Is Nothing Then Throw New Runtime.InteropServices.COMException($"No capture endpoint has the id '{endpointId}'.", CoreAudio.MMDeviceEnumerator.E_NOTFOUND)
            Dim fileName As String = Environment.GetEnvironmentVariable(SourceVariable)
            If String.IsNullOrEmpty(fileName) Then fileName = ToneFile(endpoint)
            Return New WaveMediaSource(fileName) With {.IsLive = True}
        End Function

        ''' <summary>
        ''' One second of a 440 Hz tone at a quarter of full scale, in the endpoint's format.
        ''' </summary>
        Private Shared Function ToneFile(endpoint As CoreAudio.AudioEndpoint) As String
            Directory.CreateDirectory(CoreAudio.MMDeviceEnumerator.OutputFolder)
            Dim fileName As String = Path.Combine(CoreAudio.MMDeviceEnumerator.OutputFolder, $"{endpoint.Name} source {Process.GetCurrentProcess().Id}.wav")
            If File.Exists(fileName) Then Return fileName
            Dim frames As Integer = endpoint.SampleRate
            Dim blockAlign As Integer = endpoint.Channels * 2
            Using writer As New BinaryWriter(File.Create(fileName))
                writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36 + frames * blockAlign)
                writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(1S)
                writer.Write(CShort(endpoint.Channels))
                writer.Write(endpoint.SampleRate)
                writer.Write(endpoint.SampleRate * blockAlign)
                writer.Write(CShort(blockAlign))
                writer.Write(16S)
                writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                writer.Write(frames * blockAlign)
                For frame As Integer = 0 To frames - 1
                    Dim sample As Short = CShort(8192 * Math.Sin(2 * Math.PI * 440 * frame / endpoint.SampleRate))
                    For channel As Integer = 1 To endpoint.Channels
                        writer.Write(sample)
                    Next
                Next
            End Using
            Return fileName
        End Function

    End Class

End Namespace

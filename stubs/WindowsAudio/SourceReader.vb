' Stand-in for the Media Foundation source reader over a WAV media source (SourceResolver.vb). It
' gives 16-bit PCM at the file's rate in samples of 100 ms, widens mono to stereo when stereo is
' asked for, seeks by time, and reports the end of the stream.
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM

Namespace MediaFoundation

    Friend Class SourceReader
        Implements IMFSourceReader

        Private Const VT_UI4 As Short = 19
        Private Const VT_UI8 As Short = 21
        Private Const MF_E_INVALIDMEDIATYPE As Integer = &HC00D36B4
        Private Const MF_E_ATTRIBUTENOTFOUND As Integer = &HC00D36E6
        Private Const MF_E_UNSUPPORTED_TIME_FORMAT As Integer = &HC00D3E86

        Private ReadOnly _Source As WaveMediaSource
        Private ReadOnly _File As FileStream
        Private _OutputChannels As Integer
        ''' <summary>
        ''' The next frame to read.
        ''' </summary>
        Private _Position As Long
        ''' <summary>
        ''' For a live source: the time since the first sample was asked for.
        ''' </summary>
        Private ReadOnly _LiveClock As New Stopwatch

        Public Sub New(source As WaveMediaSource)
            _Source = source
            _File = New FileStream(source.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            _OutputChannels = source.Channels
        End Sub

        Public Sub VtblGap1_1() Implements IMFSourceReader._VtblGap1_1 : End Sub

        ''' <summary>
        ''' A WAV file has one stream, which is always read.
        ''' </summary>
        Public Sub SetStreamSelection(streamIndex As UInteger, selected As Boolean) Implements IMFSourceReader.SetStreamSelection
        End Sub

        Public Sub VtblGap2_1() Implements IMFSourceReader._VtblGap2_1 : End Sub

        Public Sub GetCurrentMediaType(streamIndex As UInteger, ByRef mediaType As IMFMediaType) Implements IMFSourceReader.GetCurrentMediaType
            Dim type As New MediaAttributes
            type.Values(Guids.Attributes.MF_MT_MAJOR_TYPE) = Guids.MediaTypes.MFMediaType_Audio
            type.Values(Guids.Attributes.MF_MT_SUBTYPE) = Guids.AudioFormats.MFAudioFormat_PCM
            type.Values(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS) = CUInt(_OutputChannels)
            type.Values(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND) = CUInt(_Source.SampleRate)
            type.Values(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE) = 16UI
            type.Values(Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT) = CUInt(_OutputChannels * 2)
            type.Values(Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND) = CUInt(_Source.SampleRate * _OutputChannels * 2)
            mediaType = type
        End Sub

        ''' <summary>
        ''' Takes 16-bit PCM at the file's rate, with the file's channels or, from mono, two.
        ''' </summary>
        Public Sub SetCurrentMediaType(streamIndex As UInteger, reserved As IntPtr, mediaType As IMFMediaType) Implements IMFSourceReader.SetCurrentMediaType
            Dim values As Dictionary(Of Guid, Object) = DirectCast(mediaType, MediaAttributes).Values
            Dim channels As Integer = CInt(If(values.ContainsKey(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS), values(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS), _Source.Channels))
            Dim rate As Integer = CInt(If(values.ContainsKey(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND), values(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND), _Source.SampleRate))
            Dim bits As Integer = CInt(If(values.ContainsKey(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE), values(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE), 16))
            If bits <> 16 OrElse rate <> _Source.SampleRate OrElse (channels <> _Source.Channels AndAlso Not (channels = 2 AndAlso _Source.Channels = 1)) Then
                Throw New COMException("The stand-in cannot convert to this media type.", MF_E_INVALIDMEDIATYPE)
            End If
            _OutputChannels = channels
        End Sub

        Public Sub SetCurrentPosition(timeFormat As Guid, position As IntPtr) Implements IMFSourceReader.SetCurrentPosition
            If timeFormat <> Guid.Empty Then Throw New COMException("Only 100 ns units are stood in.", MF_E_UNSUPPORTED_TIME_FORMAT)
            Dim value As PropVariant = Marshal.PtrToStructure(Of PropVariant)(position)
            _Position = Math.Max(0, Math.Min(_Source.Frames, value.hVal * _Source.SampleRate \ TimeSpan.TicksPerSecond))
        End Sub

        ''' <summary>
        ''' Reads the next 100 ms, or what is left of the file; at the end the flags say
        ''' MF_SOURCE_READERF_ENDOFSTREAM and there is no sample.
        ''' </summary>
        Public Function ReadSample(streamIndex As UInteger, controlFlags As Integer, ByRef actualStreamIndex As UInteger, ByRef streamFlags As MF_SOURCE_READER_FLAG,
                                   ByRef timestamp As Long, ByRef sample As IMFSample) As Integer Implements IMFSourceReader.ReadSample
            ' The stream index and the control flags are ignored. Every call reads the one stream,
            ' and a drain request reads just like any other call, where Media Foundation acts on
            ' it.
            actualStreamIndex = 0
            timestamp = FramesToTicks(_Position)
            Dim frames As Integer = CInt(Math.Min(_Source.SampleRate \ 10, If(_Source.IsLive, Long.MaxValue, _Source.Frames - _Position)))
            If frames <= 0 Then
                streamFlags = MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM
                sample = Nothing
                Return 0
            End If

            Dim source(frames * _Source.BlockAlign - 1) As Byte
            If _Source.IsLive Then
                ' A line input gives its audio as it comes: the 100 ms are there once they have passed.
                If Not _LiveClock.IsRunning Then _LiveClock.Start()
                Dim wait As Long = FramesToTicks(_Position + frames) - _LiveClock.Elapsed.Ticks
                If wait > 0 Then Threading.Thread.Sleep(TimeSpan.FromTicks(wait))
                For frame As Integer = 0 To frames - 1
                    _File.Position = _Source.DataOffset + ((_Position + frame) Mod _Source.Frames) * _Source.BlockAlign
                    _File.Read(source, frame * _Source.BlockAlign, _Source.BlockAlign)
                Next
            Else
                _File.Position = _Source.DataOffset + _Position * _Source.BlockAlign
                _File.Read(source, 0, source.Length)
            End If
            Dim output As Byte() = source
            If _OutputChannels = 2 AndAlso _Source.Channels = 1 Then
                output = New Byte(frames * 4 - 1) {}
                For frame As Integer = 0 To frames - 1
                    Array.Copy(source, frame * 2, output, frame * 4, 2)
                    Array.Copy(source, frame * 2, output, frame * 4 + 2, 2)
                Next
            End If

            Dim buffer As New MediaBuffer(output.Length)
            Dim data As IntPtr
            buffer.Lock(data, Nothing, Nothing)
            Marshal.Copy(output, 0, data, output.Length)
            buffer.Unlock()
            buffer.SetCurrentLength(output.Length)
            Dim result As New Sample
            result.AddBuffer(buffer)
            result.SetSampleTime(timestamp)
            result.SetSampleDuration(FramesToTicks(_Position + frames) - timestamp)
            _Position += frames

            streamFlags = MF_SOURCE_READER_FLAG.None
            sample = result
            Return 0
        End Function

        ''' <summary>
        ''' Reading is synchronous, so no sample is ever pending.
        ''' </summary>
        Public Sub Flush(streamIndex As UInteger) Implements IMFSourceReader.Flush
        End Sub

        Public Sub VtblGap3_1() Implements IMFSourceReader._VtblGap3_1 : End Sub

        Public Function GetPresentationAttribute(streamIndex As UInteger, attribute As Guid, ByRef value As PropVariant) As Integer Implements IMFSourceReader.GetPresentationAttribute
            ' Every source reports the file's duration and says it is seekable and pausable, a
            ' live line input too. A Windows capture source reports MFMEDIASOURCE_IS_LIVE instead.
            If attribute = Guids.Attributes.MF_PD_DURATION Then
                value = New PropVariant With {.vt = VT_UI8, .uhVal = CULng(_Source.Duration.Ticks)}
            ElseIf attribute = Guids.Attributes.MF_SOURCE_READER_MEDIASOURCE_CHARACTERISTICS Then
                value = New PropVariant With {.vt = VT_UI4, .ulVal = MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_SEEK Or MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_PAUSE}
            Else
                Return MF_E_ATTRIBUTENOTFOUND
            End If
            Return 0
        End Function

        Private Function FramesToTicks(frames As Long) As Long
            Return frames * TimeSpan.TicksPerSecond \ _Source.SampleRate
        End Function

    End Class

End Namespace

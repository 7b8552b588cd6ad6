' Stand-in for a WASAPI shared-mode stream on an endpoint: IAudioClient with its render client,
' clock, stream volume and session control. In place of a sound card it plays into a WAV file in the
' stream's format, in real time: written frames wait in the stream buffer, and as the clock runs they
' are played, scaled by their channel volumes, and appended to the file. The clock stops when the
' buffer runs dry; Reset drops what is still waiting.
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.MediaFoundation

Namespace CoreAudio

    Friend Class AudioClient
        Implements IAudioClient, IAudioRenderClient, IAudioClock, IAudioStreamVolume, IAudioSessionControl

        Private Const AUDCLNT_E_NOT_INITIALIZED As Integer = &H88890001
        Private Const AUDCLNT_E_ALREADY_INITIALIZED As Integer = &H88890002
        Private Const AUDCLNT_E_NOT_STOPPED As Integer = &H88890005
        Private Const AUDCLNT_E_BUFFER_TOO_LARGE As Integer = &H88890006
        Private Const E_NOINTERFACE As Integer = &H80004002
        Private Const E_INVALIDARG As Integer = &H80070057

        Private Shared _FileCount As Integer

        Private ReadOnly _Endpoint As AudioEndpoint
        Private ReadOnly _Lock As New Object
        Private ReadOnly _SessionEvents As New List(Of IAudioSessionEvents)

        Private _Initialised As Boolean
        Private _Format As SmxTypes.WAVEFORMATEX
        Private _Volumes As Single()
        ''' <summary>
        ''' The stream buffer, a ring of _BufferFrames frames.
        ''' </summary>
        Private _Buffer As Byte()
        Private _BufferFrames As Long
        Private _WriteBlock As IntPtr
        Private _WriteBlockSize As Integer
        Private _Written As Long
        Private _Played As Long
        Private _Started As Boolean
        Private _LastTimestamp As Long
        ''' <summary>
        ''' Frames the clock has run for but not yet played, as a fraction of a frame.
        ''' </summary>
        Private _Due As Double
        Private _File As FileStream

        ''' <summary>
        ''' The WAV file the stream plays into, once initialised.
        ''' </summary>
        Public ReadOnly Property OutputPath As String

        Public Sub New(endpoint As AudioEndpoint)
            _Endpoint = endpoint
        End Sub

#Region "IAudioClient"

        Public Function Initialize(shareMode As AUDCLNT_SHAREMODE, streamFlags As AudioClientStreamFlags, bufferDuration As Long, periodicity As Long,
                                   ByRef format As SmxTypes.WAVEFORMATEX, ByRef audioSessionGuid As Guid) As Integer Implements IAudioClient.Initialize
            SyncLock _Lock
                If _Initialised Then Return AUDCLNT_E_ALREADY_INITIALIZED
                _Format = format
                _Volumes = Enumerable.Repeat(1.0F, format.nChannels).ToArray()
                ' As in shared mode, a buffer of less than 10 ms is raised to 10 ms.
                _BufferFrames = Math.Max(bufferDuration, TimeSpan.TicksPerMillisecond * 10) * format.nSamplesPerSec \ TimeSpan.TicksPerSecond
                _Buffer = New Byte(CInt(_BufferFrames * format.nBlockAlign) - 1) {}

                Directory.CreateDirectory(MMDeviceEnumerator.OutputFolder)
                _OutputPath = Path.Combine(MMDeviceEnumerator.OutputFolder, $"{_Endpoint.Name} {Process.GetCurrentProcess().Id}-{Threading.Interlocked.Increment(_FileCount)}.wav")
                _File = New FileStream(_OutputPath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite Or FileShare.Delete)
                WriteWaveHeader()
                _Initialised = True
                _Endpoint.LastClient = Me
                Return 0
            End SyncLock
        End Function

        Public Sub VtblGap1_2() Implements IAudioClient._VtblGap1_2 : End Sub

        Public Function GetCurrentPadding(ByRef numPaddingFrames As UInteger) As Integer Implements IAudioClient.GetCurrentPadding
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                Advance()
                numPaddingFrames = CUInt(_Written - _Played)
                Return 0
            End SyncLock
        End Function

        Public Sub VtblGap2_1() Implements IAudioClient._VtblGap2_1 : End Sub

        ''' <summary>
        ''' The endpoint's format, 16-bit PCM.
        ''' </summary>
        Public Sub GetMixFormat(ByRef deviceFormat As IntPtr) Implements IAudioClient.GetMixFormat
            Dim mix As New SmxTypes.WAVEFORMATEX With {
                .wFormatTag = 1, .nChannels = CUShort(_Endpoint.Channels), .nSamplesPerSec = CUInt(_Endpoint.SampleRate),
                .wBitsPerSample = 16, .nBlockAlign = CUShort(_Endpoint.Channels * 2)}
            mix.nAvgBytesPerSec = mix.nSamplesPerSec * mix.nBlockAlign
            deviceFormat = Marshal.AllocCoTaskMem(Marshal.SizeOf(mix))
            Marshal.StructureToPtr(mix, deviceFormat, False)
        End Sub

        Public Sub VtblGap3_1() Implements IAudioClient._VtblGap3_1 : End Sub

        Public Function Start() As Integer Implements IAudioClient.Start
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                If _Started Then Return AUDCLNT_E_NOT_STOPPED
                _Started = True
                _LastTimestamp = Stopwatch.GetTimestamp()
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' S_FALSE (1) when the stream was already stopped.
        ''' </summary>
        Public Function [Stop]() As Integer Implements IAudioClient.Stop
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                If Not _Started Then Return 1
                Advance()
                _Started = False
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Drops the frames still waiting and sets the clock back to zero; S_FALSE (1) when the stream
        ''' was already reset.
        ''' </summary>
        Public Function Reset() As Integer Implements IAudioClient.Reset
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                If _Started Then Return AUDCLNT_E_NOT_STOPPED
                If _Written = 0 AndAlso _Played = 0 Then Return 1
                _Written = 0
                _Played = 0
                _Due = 0
                Return 0
            End SyncLock
        End Function

        Public Sub VtblGap4_1() Implements IAudioClient._VtblGap4_1 : End Sub

        ''' <summary>
        ''' This one object is the render client, clock, stream volume and session control.
        ''' </summary>
        Public Sub GetService(ByRef iid As Guid, ByRef service As Object) Implements IAudioClient.GetService
            If Not {Guids.IID_IAudioRenderClient, Guids.IID_IAudioClock, Guids.IID_IAudioStreamVolume, Guids.IID_IAudioSessionControl}.Contains(iid) Then
                Throw New COMException("The service is not stood in.", E_NOINTERFACE)
            End If
            service = Me
        End Sub

#End Region

#Region "IAudioRenderClient"

        Public Function GetBuffer(numFramesRequested As UInteger, ByRef data As IntPtr) As Integer Implements IAudioRenderClient.GetBuffer
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                Advance()
                If numFramesRequested > _BufferFrames - (_Written - _Played) Then Return AUDCLNT_E_BUFFER_TOO_LARGE
                Dim size As Integer = CInt(numFramesRequested * _Format.nBlockAlign)
                If size > _WriteBlockSize Then
                    Marshal.FreeHGlobal(_WriteBlock)
                    _WriteBlock = Marshal.AllocHGlobal(size)
                    _WriteBlockSize = size
                End If
                data = _WriteBlock
                Return 0
            End SyncLock
        End Function

        ''' <summary>
        ''' Moves the frames from the block GetBuffer gave into the stream buffer, or silence for
        ''' AUDCLNT_BUFFERFLAGS_SILENT.
        ''' </summary>
        Public Function ReleaseBuffer(numFramesWritten As UInteger, flags As AudioClientBufferFlags) As Integer Implements IAudioRenderClient.ReleaseBuffer
            SyncLock _Lock
                Dim blockAlign As Integer = _Format.nBlockAlign
                For frame As Long = 0 To numFramesWritten - 1
                    Dim offset As Integer = CInt(((_Written + frame) Mod _BufferFrames) * blockAlign)
                    If (flags And AudioClientBufferFlags.AUDCLNT_BUFFERFLAGS_SILENT) <> 0 Then
                        Array.Clear(_Buffer, offset, blockAlign)
                    Else
                        Marshal.Copy(_WriteBlock + CInt(frame * blockAlign), _Buffer, offset, blockAlign)
                    End If
                Next
                _Written += numFramesWritten
                Return 0
            End SyncLock
        End Function

#End Region

#Region "IAudioClock"

        ''' <summary>
        ''' The clock counts frames.
        ''' </summary>
        Public Sub GetFrequency(ByRef frequency As ULong) Implements IAudioClock.GetFrequency
            frequency = _Format.nSamplesPerSec
        End Sub

        Public Function GetPosition(ByRef position As ULong, ByRef qpcPosition As ULong) As Integer Implements IAudioClock.GetPosition
            SyncLock _Lock
                Advance()
                position = CULng(_Played)
                qpcPosition = CULng(Stopwatch.GetTimestamp() * (TimeSpan.TicksPerSecond / Stopwatch.Frequency))
                Return 0
            End SyncLock
        End Function

#End Region

#Region "IAudioStreamVolume"

        Public Sub VtblGap5_1() Implements IAudioStreamVolume._VtblGap1_1 : End Sub

        Public Function SetChannelVolume(index As UInteger, level As Single) As Integer Implements IAudioStreamVolume.SetChannelVolume
            SyncLock _Lock
                If Not _Initialised Then Return AUDCLNT_E_NOT_INITIALIZED
                If index >= _Volumes.Length OrElse level < 0 OrElse level > 1 Then Return E_INVALIDARG
                _Volumes(CInt(index)) = level
                Return 0
            End SyncLock
        End Function

#End Region

#Region "IAudioSessionControl"

        Public Sub VtblGap6_7() Implements IAudioSessionControl._VtblGap1_7 : End Sub

        Public Sub RegisterAudioSessionNotification(client As IAudioSessionEvents) Implements IAudioSessionControl.RegisterAudioSessionNotification
            SyncLock _SessionEvents
                _SessionEvents.Add(client)
            End SyncLock
        End Sub

        Public Sub UnregisterAudioSessionNotification(client As IAudioSessionEvents) Implements IAudioSessionControl.UnregisterAudioSessionNotification
            SyncLock _SessionEvents
                _SessionEvents.Remove(client)
            End SyncLock
        End Sub

#End Region

        ''' <summary>
        ''' Runs the clock up to now: plays the frames due, as far as the buffer holds them. Time with
        ''' nothing to play is lost, so the clock stops while the buffer is empty.
        ''' </summary>
        Private Sub Advance()
            If Not _Started Then Return
            Dim now As Long = Stopwatch.GetTimestamp()
            _Due += (now - _LastTimestamp) * CDbl(_Format.nSamplesPerSec) / Stopwatch.Frequency
            _LastTimestamp = now
            Dim frames As Long = Math.Min(CLng(Math.Floor(_Due)), _Written - _Played)
            If frames <= 0 Then
                If _Written = _Played Then _Due = 0
                Return
            End If
            _Due -= frames

            Dim blockAlign As Integer = _Format.nBlockAlign
            Dim played(CInt(frames * blockAlign) - 1) As Byte
            For frame As Long = 0 To frames - 1
                Dim offset As Integer = CInt(((_Played + frame) Mod _BufferFrames) * blockAlign)
                For channel As Integer = 0 To _Format.nChannels - 1
                    Dim sample As Short = BitConverter.ToInt16(_Buffer, offset + channel * 2)
                    Dim scaled As Short = CShort(Math.Round(sample * _Volumes(channel)))
                    BitConverter.GetBytes(scaled).CopyTo(played, CInt(frame * blockAlign) + channel * 2)
                Next
            Next
            _Played += frames
            _File.Seek(0, SeekOrigin.End)
            _File.Write(played, 0, played.Length)
            Dim dataLength As Integer = CInt(_File.Length) - 44
            _File.Seek(4, SeekOrigin.Begin)
            _File.Write(BitConverter.GetBytes(36 + dataLength), 0, 4)
            _File.Seek(40, SeekOrigin.Begin)
            _File.Write(BitConverter.GetBytes(dataLength), 0, 4)
            _File.Flush()
        End Sub

        ''' <summary>
        ''' A 44-byte PCM header with no data yet.
        ''' </summary>
        Private Sub WriteWaveHeader()
            Using writer As New BinaryWriter(New MemoryStream)
                writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36)
                writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(1US)
                writer.Write(_Format.nChannels)
                writer.Write(_Format.nSamplesPerSec)
                writer.Write(_Format.nSamplesPerSec * _Format.nBlockAlign)
                writer.Write(_Format.nBlockAlign)
                writer.Write(16US)
                writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                writer.Write(0)
                _File.Write(DirectCast(writer.BaseStream, MemoryStream).ToArray(), 0, 44)
            End Using
            _File.Flush()
        End Sub

    End Class

End Namespace

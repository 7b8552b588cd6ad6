Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldeLio.Multimedia5
Imports GaldeLio.Smx5
Imports GaldeLio.Smx5.MediaFoundation

''' <summary>
''' Records a capture device's audio into a 16-bit PCM WAV file, read the way the audio player
''' reads a line input: the endpoint as a Media Foundation device source, through a source reader.
''' Recording starts at once, at the first sound above a level, or when resumed; it can be paused
''' and resumed, and is then saved (converted to the destination format, with its peak file) or
''' abandoned.
''' </summary>
Public Class AudioRecorderBase
    Implements IDisposable

    ''' <summary>
    ''' What to record into and how to start.
    ''' </summary>
    Public Class RecordFileParams

        Public Enum StartModeEnum
            Immediately = 0
            ''' <summary>
            ''' Waits for a level of LevelTriggerPercent (of full scale) on the input.
            ''' </summary>
            WhenLevelTriggered = 1
            ''' <summary>
            ''' Waits, paused, for ResumeRecording.
            ''' </summary>
            WaitForResume = 2
        End Enum

        ''' <summary>
        ''' The file the recording is saved as; its format is DestinationFormat's.
        ''' </summary>
        Public Property Filename As String = ""

        Public Property StartMode As StartModeEnum = StartModeEnum.Immediately

        Public Property LevelTriggerPercent As Single = 5

        Public Property DestinationFormat As New AudioFormat

        ''' <summary>
        ''' When set, the recording is made in this folder and moved to Filename when saved.
        ''' </summary>
        Public Property RecordingTemporaryPath As String = ""

        ''' <summary>
        ''' Makes the recording's peak file when it is saved.
        ''' </summary>
        Public Property WritePeakFile As Boolean

    End Class

    Public Enum RecorderStateEnum
        Idle = 0
        WaitingForLevel = 1
        Recording = 2
        Paused = 3
    End Enum

    ''' <summary>
    ''' Raised (on the capture thread when the level triggers) when State changes.
    ''' </summary>
    Public Event StateChanged(sender As AudioRecorderBase, newState As RecorderStateEnum)

    Private Const MF_SOURCE_READER_FIRST_AUDIO_STREAM As UInteger = UInteger.MaxValue - 2
    ' Media Foundation's attribute and type ids.
    Private Shared ReadOnly MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE As New Guid("C60AC5FE-252A-478F-A0EF-BC8FA5F7CAD3")
    Private Shared ReadOnly MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_GUID As New Guid("14DD9A1C-7CFF-41BE-B1B9-BA1AC6ECB571")
    Private Shared ReadOnly MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID As New Guid("30DA9258-FEB9-47A7-A453-763A7A8E1C5F")
    Private Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48EBA18E-F8C9-4687-BF11-0A74C9F96A8F")
    Private Shared ReadOnly MF_MT_SUBTYPE As New Guid("F7E34C9A-42E8-4714-B74B-CB29D72C35E5")
    Private Shared ReadOnly MF_MT_AUDIO_NUM_CHANNELS As New Guid("37E48BF5-645E-4C5B-89DE-ADA9E29B696A")
    Private Shared ReadOnly MF_MT_AUDIO_SAMPLES_PER_SECOND As New Guid("5FAEEAE7-0290-4C31-9E8A-C534F68D9DBA")
    Private Shared ReadOnly MF_MT_AUDIO_AVG_BYTES_PER_SECOND As New Guid("1AAB75C8-CFEF-451C-AB95-AC034B8E1731")
    Private Shared ReadOnly MF_MT_AUDIO_BLOCK_ALIGNMENT As New Guid("322DE230-9EEB-43BD-AB7A-FF412251541D")
    Private Shared ReadOnly MF_MT_AUDIO_BITS_PER_SAMPLE As New Guid("F2DEB57F-40FA-4764-AA33-ED4F2D1FF669")
    Private Shared ReadOnly MFMediaType_Audio As New Guid("73647561-0000-0010-8000-00AA00389B71")
    Private Shared ReadOnly MFAudioFormat_PCM As New Guid("00000001-0000-0010-8000-00AA00389B71")

    Private ReadOnly _CaptureDeviceId As String
    Private ReadOnly _Lock As New Object
    Private _Params As RecordFileParams
    Private _Reader As IMFSourceReader
    Private _CaptureThread As Thread
    Private _Stopping As Boolean
    Private _File As FileStream
    Private _WorkingFilename As String
    Private _Channels As Integer
    Private _SampleRate As Integer
    Private _FramesWritten As Long

    ''' <summary>
    ''' A recorder on the capture device of that id (SmxDeviceInfo.ID).
    ''' </summary>
    Public Sub New(captureDeviceId As String)
        _CaptureDeviceId = captureDeviceId
    End Sub

    Private _State As RecorderStateEnum = RecorderStateEnum.Idle
    Public ReadOnly Property State As RecorderStateEnum
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' The length of audio recorded so far.
    ''' </summary>
    Public ReadOnly Property RecordedTime As TimeSpan
        Get
            Return If(_SampleRate = 0, TimeSpan.Zero, TimeSpan.FromTicks(_FramesWritten * TimeSpan.TicksPerSecond \ _SampleRate))
        End Get
    End Property

    ''' <summary>
    ''' Opens the capture device and starts recording as params.StartMode says.
    ''' </summary>
    Public Function StartRecording(params As RecordFileParams) As Boolean
        SyncLock _Lock
            If _State <> RecorderStateEnum.Idle Then Return False
            _Params = params
            Dim workingFolder = If(String.IsNullOrEmpty(params.RecordingTemporaryPath), Path.GetDirectoryName(Path.GetFullPath(params.Filename)), params.RecordingTemporaryPath)
            _WorkingFilename = If(String.IsNullOrEmpty(params.RecordingTemporaryPath) AndAlso params.DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.WAV,
                                  params.Filename, Path.Combine(workingFolder, Path.GetFileNameWithoutExtension(params.Filename) & ".recording.wav"))
            OpenCaptureDevice()
            Directory.CreateDirectory(workingFolder)
            _File = New FileStream(_WorkingFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
            _FramesWritten = 0
            WriteWaveHeader()
            _Stopping = False
            Select Case params.StartMode
                Case RecordFileParams.StartModeEnum.WhenLevelTriggered : SetState(RecorderStateEnum.WaitingForLevel)
                Case RecordFileParams.StartModeEnum.WaitForResume : SetState(RecorderStateEnum.Paused)
                Case Else : SetState(RecorderStateEnum.Recording)
            End Select
            _CaptureThread = New Thread(AddressOf CaptureLoop) With {.IsBackground = True, .Name = "AudioRecorder"}
            _CaptureThread.Start()
            Return True
        End SyncLock
    End Function

    Public Function PauseRecording() As Boolean
        SyncLock _Lock
            If _State = RecorderStateEnum.Idle OrElse _State = RecorderStateEnum.Paused Then Return False
            SetState(RecorderStateEnum.Paused)
            Return True
        End SyncLock
    End Function

    Public Function ResumeRecording() As Boolean
        SyncLock _Lock
            If _State <> RecorderStateEnum.Paused AndAlso _State <> RecorderStateEnum.WaitingForLevel Then Return False
            SetState(RecorderStateEnum.Recording)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Stops recording until the input's level reaches the trigger level again.
    ''' </summary>
    Public Function WaitForLevel() As Boolean
        SyncLock _Lock
            If _State = RecorderStateEnum.Idle Then Return False
            SetState(RecorderStateEnum.WaitingForLevel)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Stops recording. Saved, the recording becomes params.Filename in the destination format
    ''' (with its peak file when asked); otherwise it is deleted.
    ''' </summary>
    Public Function StopRecording(save As Boolean) As Boolean
        SyncLock _Lock
            If _State = RecorderStateEnum.Idle Then Return False
            _Stopping = True
        End SyncLock
        _CaptureThread.Join()
        SyncLock _Lock
            _File.Dispose()
            _File = Nothing
            CloseCaptureDevice()
            SetState(RecorderStateEnum.Idle)
            If Not save Then
                File.Delete(_WorkingFilename)
                Return True
            End If
            If _WorkingFilename <> _Params.Filename Then
                If _Params.DestinationFormat.FormatType = AudioFormat.FormatTypeEnum.WAV Then
                    File.Copy(_WorkingFilename, _Params.Filename, True)
                Else
                    ConvertAudioFile(_WorkingFilename, _Params.Filename, If(_Params.DestinationFormat.BitRate > 0, $"-b:a {_Params.DestinationFormat.BitRate}k", ""))
                End If
                File.Delete(_WorkingFilename)
            End If
            If _Params.WritePeakFile Then Call New PeakFile().ScanAudioFile(_Params.Filename, "", True)
            Return True
        End SyncLock
    End Function

    Private Sub SetState(newState As RecorderStateEnum)
        If _State = newState Then Return
        _State = newState
        RaiseEvent StateChanged(Me, newState)
    End Sub

#Region "Capture"

    ''' <summary>
    ''' The audio player's Media Foundation functions (NativeMethods, internal to GaldeLio.Smx5),
    ''' called as it calls them for a line input.
    ''' </summary>
    Private Shared Function CallSmxNative(name As String, args As Object()) As Integer
        Dim nativeMethods = GetType(Smx).Assembly.GetType("GaldeLio.Smx5.NativeMethods", True)
        Return CInt(nativeMethods.GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args))
    End Function

    ''' <summary>
    ''' Opens the capture endpoint as a device source and a reader of it that gives 16-bit PCM in
    ''' the endpoint's channels and rate.
    ''' </summary>
    Private Sub OpenCaptureDevice()
        Dim args As Object() = {Nothing, 2}
        Marshal.ThrowExceptionForHR(CallSmxNative("MFCreateAttributes", args))
        Dim attributes = DirectCast(args(0), IMFAttributes)
        attributes.SetGUID(MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE, MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_GUID)
        attributes.SetString(MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID, _CaptureDeviceId)
        args = {attributes, Nothing}
        Marshal.ThrowExceptionForHR(CallSmxNative("MFCreateDeviceSource", args))
        args = {args(1), Nothing, Nothing}
        Marshal.ThrowExceptionForHR(CallSmxNative("MFCreateSourceReaderFromMediaSource", args))
        _Reader = DirectCast(args(2), IMFSourceReader)
        _Reader.SetStreamSelection(MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)

        Dim nativeType As IMFMediaType = Nothing
        _Reader.GetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, nativeType)
        Dim channels, rate As UInteger
        nativeType.GetUINT32(MF_MT_AUDIO_NUM_CHANNELS, channels)
        nativeType.GetUINT32(MF_MT_AUDIO_SAMPLES_PER_SECOND, rate)
        args = {Nothing}
        Marshal.ThrowExceptionForHR(CallSmxNative("MFCreateMediaType", args))
        Dim pcmType = DirectCast(args(0), IMFMediaType)
        pcmType.SetGUID(MF_MT_MAJOR_TYPE, MFMediaType_Audio)
        pcmType.SetGUID(MF_MT_SUBTYPE, MFAudioFormat_PCM)
        pcmType.SetUINT32(MF_MT_AUDIO_NUM_CHANNELS, channels)
        pcmType.SetUINT32(MF_MT_AUDIO_SAMPLES_PER_SECOND, rate)
        pcmType.SetUINT32(MF_MT_AUDIO_BITS_PER_SAMPLE, 16UI)
        pcmType.SetUINT32(MF_MT_AUDIO_BLOCK_ALIGNMENT, channels * 2UI)
        pcmType.SetUINT32(MF_MT_AUDIO_AVG_BYTES_PER_SECOND, rate * channels * 2UI)
        _Reader.SetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, IntPtr.Zero, pcmType)
        _Channels = CInt(channels)
        _SampleRate = CInt(rate)
    End Sub

    Private Sub CloseCaptureDevice()
        If _Reader IsNot Nothing AndAlso Marshal.IsComObject(_Reader) Then Marshal.ReleaseComObject(_Reader)
        _Reader = Nothing
    End Sub

    ''' <summary>
    ''' Reads the input as it comes; while recording, appends it to the file; while waiting for
    ''' the level, starts recording at the first block that reaches it.
    ''' </summary>
    Private Sub CaptureLoop()
        Try
            CaptureUntilStopped()
        Catch ex As Exception
            ' A device that fails (unplugged) ends the capture; what was recorded stays.
            Trace.WriteLine($"AudioRecorderBase: capture from '{_CaptureDeviceId}' ended: {ex.Message}")
        End Try
    End Sub

    Private Sub CaptureUntilStopped()
        Do Until _Stopping
            Dim streamIndex As UInteger, flags As MF_SOURCE_READER_FLAG, timestamp As Long
            Dim sample As IMFSample = Nothing
            Marshal.ThrowExceptionForHR(_Reader.ReadSample(MF_SOURCE_READER_FIRST_AUDIO_STREAM, 0, streamIndex, flags, timestamp, sample))
            If (flags And MF_SOURCE_READER_FLAG.MF_SOURCE_READERF_ENDOFSTREAM) <> 0 Then Exit Do
            If sample Is Nothing Then Continue Do
            Dim buffer As IMFMediaBuffer = Nothing
            sample.ConvertToContiguousBuffer(buffer)
            Dim data As IntPtr, maxLength, length As Integer
            buffer.Lock(data, maxLength, length)
            Dim bytes(length - 1) As Byte
            Marshal.Copy(data, bytes, 0, length)
            buffer.Unlock()
            SyncLock _Lock
                If _State = RecorderStateEnum.WaitingForLevel AndAlso PeakPercent(bytes) >= _Params.LevelTriggerPercent Then SetState(RecorderStateEnum.Recording)
                If _State = RecorderStateEnum.Recording AndAlso Not _Stopping Then
                    _File.Write(bytes, 0, bytes.Length)
                    _FramesWritten += bytes.Length \ (2 * _Channels)
                    WriteDataLength()
                End If
            End SyncLock
        Loop
    End Sub

    Private Shared Function PeakPercent(bytes As Byte()) As Double
        Dim peak As Integer
        For i = 0 To bytes.Length - 2 Step 2
            peak = Math.Max(peak, Math.Abs(CInt(BitConverter.ToInt16(bytes, i))))
        Next
        Return 100.0 * peak / 32768
    End Function

    Private Sub WriteWaveHeader()
        Dim writer As New BinaryWriter(_File)
        writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
        writer.Write(36)
        writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        writer.Write(16)
        writer.Write(1S)
        writer.Write(CShort(_Channels))
        writer.Write(_SampleRate)
        writer.Write(_SampleRate * _Channels * 2)
        writer.Write(CShort(_Channels * 2))
        writer.Write(16S)
        writer.Write(Text.Encoding.ASCII.GetBytes("data"))
        writer.Write(0)
        writer.Flush()
    End Sub

    ''' <summary>
    ''' Keeps the header's lengths those of the audio written, so the file is whole at any moment.
    ''' </summary>
    Private Sub WriteDataLength()
        Dim dataLength = CInt(_FramesWritten * 2 * _Channels)
        _File.Seek(4, SeekOrigin.Begin)
        _File.Write(BitConverter.GetBytes(36 + dataLength), 0, 4)
        _File.Seek(40, SeekOrigin.Begin)
        _File.Write(BitConverter.GetBytes(dataLength), 0, 4)
        _File.Seek(0, SeekOrigin.End)
        _File.Flush()
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If _State <> RecorderStateEnum.Idle Then StopRecording(False)
    End Sub

End Class

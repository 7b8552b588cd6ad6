' Plays one audio source (a network stream, an audio file, or a capture endpoint) through a
' shared-mode Core Audio render client, and can place the stereo signal on one chosen channel pair
' of a multichannel device. Opening resolves the source with Media Foundation, or with
' SmxOpusReader for .opus files, then initialises the render client at the source sample rate and
' starts a background player thread. That thread checks loops, pulls one sample per pass through
' EnqueueSample into a locked queue of AudioBuffer slices, writes the front slice to the device,
' and raises AudioEndReached once an end condition appears. Public commands run on short-lived
' threads and move _state between Opened, Cued, Playing, Paused, Seeking and Closing; Play only
' acts after Cue or Pause. Position is derived from the device clock, the start timestamp of the
' source and a loop offset.
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.OpusAudio5
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.CoreAudio
Imports GaldeLio.Smx5.MediaFoundation
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports System.IO

<DebuggerDisplay("{Position} ({State}) ({Source})")>
Public NotInheritable Class SmxPlayer
    Implements IDisposable, IAudioSessionEvents, IMFAsyncCallback, IMMNotificationClient

    Public Event BufferingStarted As Smx.OnBufferingStartedEventHandler
    Public Event BufferingEnded As Smx.OnBufferingEndedEventHandler

    Public Event ConnectStarted As Smx.OnConnectStartedEventHandler
    Public Event ConnectEnded As Smx.OnConnectEndedEventHandler

    Public Event LoopStarted As Smx.OnLoopStartedEventHandler
    Public Event LoopEnded As Smx.OnLoopEndedEventHandler

    Public Event Opened As Smx.OnPlayerOpenedEventHandler
    Public Event Cued As Smx.OnPlayerCuedEventHandler
    Public Event Started As Smx.OnPlayerStartedEventHandler
    Public Event AudioEndReached As Smx.OnPlayerAudioEndReachedEventHandler
    Public Event Paused As Smx.OnPlayerPausedEventHandler
    Public Event Seeked As Smx.OnPlayerSeekedEventHandler
    Public Event Stopped As Smx.OnPlayerStoppedEventHandler
    Public Event Closed As Smx.OnPlayerClosedEventHandler

    Public Event MetadataChanged As Smx.OnMetadataChangedEventHandler

    ''' <summary>
    ''' Length of one source frame in 100-ns ticks, whole-numbered; SeekInternal aligns every seek
    ''' target to it.
    ''' </summary>
    Private _ticksPerSample As Long

    ''' <summary>
    ''' Duration of the last slice written to the device; at end of source the player thread sleeps
    ''' this long before reporting the end, so that slice can play out.
    ''' </summary>
    Private _lastBufferDuration As TimeSpan
    ''' <summary>
    ''' Last volume that SetVolume applied to the stream; OpenRenderDevice reapplies it, so a fresh
    ''' player starts at 1.0.
    ''' </summary>
    Private _volume As Single = 1.0
    Private _audioSource As String = String.Empty
    Private _sourceType As SmxTypes.AudioSourceTypeEnum
    ''' <summary>
    ''' Number of source frames between two stored level peaks: the sample rate divided by 20, one
    ''' peak per 50 ms.
    ''' </summary>
    Private _peakFrame As Integer
    ''' <summary>
    ''' Fixed when a source opens; every read, seek, stop and close branches on it to use
    ''' _OpusReader or _SourceReaderWrapper.
    ''' </summary>
    Private _IsUsingOpusReader As Boolean
    ''' <summary>
    ''' Time of the last successful device write; the starvation check in PlayerThread measures from
    ''' it.
    ''' </summary>
    Private _lastBufferRenderTime As DateTime
    ''' <summary>
    ''' Integers per output frame, where each Integer carries one interleaved 16-bit left/right
    ''' pair.
    ''' </summary>
    Private _outputIntsPerFrame As Integer

    Private _outputDevice As SmxDeviceInfo

    Private _AudioClient As IAudioClient
    Private _AudioRenderClient As IAudioRenderClient
    Private _AudioClock As IAudioClock

    Private _SourceResolver As IMFSourceResolver
    Private _AudioSessionControl As IAudioSessionControl

    Private _MetadataProvider As IMFMetadataProvider
    Private _PresentationDescriptor As IMFPresentationDescriptor
    Private _MediaSource As IMFMediaSource

    Private _AudioStreamVolume As IAudioStreamVolume

    Private _OpusReader As SmxOpusReader
    Private _SourceReaderWrapper As SmxSourceReaderWrapper
    ''' <summary>
    ''' Recorded so CloseRenderDevice unregisters the endpoint callback only when registration
    ''' succeeded.
    ''' </summary>
    Private _mmNotificationRegistered As Boolean

    ''' <summary>
    ''' True when each stereo pair is written into one slot of a wider multichannel frame instead of
    ''' a plain stereo frame.
    ''' </summary>
    Private _UseSmx As Boolean

    ''' <summary>
    ''' Requested device buffer length, passed to Initialize and used by RenderNextBuffer to work
    ''' out how many frames still fit.
    ''' </summary>
    Private _BufferDuration As TimeSpan
    ''' <summary>
    ''' Sum of the Duration of every queued AudioBuffer, kept in step by the buffers_ helpers and
    ''' DumpLoop under the queue lock; ReadBuffer stops reading once it reaches MaxQueueDuration.
    ''' </summary>
    Private _QueuedDuration As TimeSpan

    Private _MMTaskId As UInt32

    ''' <summary>
    ''' Ticks per second of the positions returned by _AudioClock, cached once per device open for
    ''' Position.
    ''' </summary>
    Private _AudioClockFrequency As UInt64

    ''' <summary>
    ''' While false, Position reports zero.
    ''' </summary>
    Private _renderDeviceOpen As Boolean

    Private _renderDeviceWaveFormat As SmxTypes.WAVEFORMATEX

    Private _playerThread As Thread

    ''' <summary>
    ''' Ticks subtracted from the device clock in Position; each repeated loop pass adds the loop
    ''' length, and SeekInternal clears it after resetting the device clock.
    ''' </summary>
    Private _ClockOffset As Long

    ''' <summary>
    ''' Gain applied to samples in PostProcessBuffer; zero (the initial value) and one both leave
    ''' samples unchanged.
    ''' </summary>
    Private _VolumeScale As Single

    Private _AudioBuffers As List(Of AudioBuffer)
    Private _Peaks As List(Of SmxTypes.SMX5Peak)

    ''' <summary>
    ''' Signalled by Invoke when the resolver delivers a media source; CreateSourceReaderAsync
    ''' resets it before each resolve and waits on it.
    ''' </summary>
    Private _OpenSourceWaitEvent As ManualResetEvent

    ''' <summary>
    ''' Index into _Loops of the loop now playing, or -1 when none is active.
    ''' </summary>
    Private _ActiveLoop As Integer = -1
    ''' <summary>
    ''' Set for the whole of ExitLoop; while set, the player thread skips its state handling and
    ''' CheckLoops returns at once.
    ''' </summary>
    Private _dumpingLoop As Boolean

    ''' <summary>
    ''' When set, ReadBuffer and EnqueueSample read nothing more. Set at end of source, on source
    ''' errors, on device or session loss and by Stop; cleared by a seek or a successfully enqueued
    ''' sample.
    ''' </summary>
    Private _IsEOF As Boolean

    ''' <summary>
    ''' Loops in the order added; their Reference values start at 1 and follow that order.
    ''' </summary>
    Private _Loops As List(Of SmxTypes.SmxLoop)
    ''' <summary>
    ''' Source time in ticks (hVal) that matches device clock zero; Position adds the clock to it.
    ''' </summary>
    Private _startPosition As PropVariant

    Private _sourceWaveFormat As SmxTypes.WAVEFORMATEX
    Private _outputWaveFormat As SmxTypes.WAVEFORMATEXTENSIBLE

    ''' <summary>
    ''' When set, the timestamp of the next enqueued sample replaces _startPosition, and CheckLoops
    ''' ignores loops until that happens.
    ''' </summary>
    Private _setStartTime As Boolean

    ''' <summary>
    ''' Its numeric value is the channel-pair index: 0 means plain stereo, 1 means output channels 2
    ''' and 3, and so on.
    ''' </summary>
    Private _smxChannels As SmxTypes.SmxChannelsEnum

    Private _playedDuration As TimeSpan
    Private _duration As TimeSpan

    Private _state As Smx.PlayerStateEnum

    ''' <summary>
    ''' Written by EnqueueSample, the device and session callbacks and CloseInternal; the player
    ''' thread passes it on as the reason of AudioEndReached.
    ''' </summary>
    Private _endReachedReason As SmxTypes.AudioEndReachedReasonEnum
    Private _endReachedDescription As String = ""

    Dim _metadata As List(Of Tuple(Of String, String))

    ''' <summary>
    ''' Taken by the public commands while they create their worker thread, and by EnqueueSample for
    ''' the whole handling of one sample.
    ''' </summary>
    Private _commandLockObj As Object

    Private _resolverFlags As UInt32
    Private _playerNumber As Integer = 1

    ''' <summary>
    ''' Used as the event log source name; the constructor replaces it only with a non-blank name.
    ''' </summary>
    Private _appName As String = "GaldeLio Smx 5 Library"

    Private _maxQueueDuration As TimeSpan = Smx.MaxQueueDuration

    ''' <summary>
    ''' Gets or sets the Maximum Queue Duration of the Player.
    ''' </summary>
    ''' <value>Any valid TimeSpan from 2 seconds + </value>
    ''' <returns>The set value.</returns>
    Public Property MaxQueueDuration As TimeSpan
        Get
            Return _maxQueueDuration
        End Get
        Set(value As TimeSpan)
            ' A new value is ignored when no source reader wrapper exists (before opening, or for
            ' Opus files) or when it is under 2 seconds; otherwise the stored limit and the
            ' wrapper limit change together.
            If _SourceReaderWrapper IsNot Nothing AndAlso value >= TimeSpan.FromSeconds(2) Then
                _maxQueueDuration = value
                _SourceReaderWrapper.MaxQueueDuration = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set once AudioEndReached has been raised, so it is not raised again; SeekInternal and
    ''' OpenInternal clear it.
    ''' </summary>
    Private _audioEndReached As Boolean
    ''' <summary>
    ''' Creates the shared objects and the fixed part of the output format; nothing is opened until
    ''' OpenAsync.
    ''' </summary>
    Public Sub New(playerNumber As Integer, appName As String)
        _playerNumber = playerNumber
        If Not String.IsNullOrWhiteSpace(appName) Then
            _appName = appName
        End If
        _resolverFlags = &H10011UI
        _commandLockObj = New Object
        ' Starts signalled; only a resolve in progress holds it reset.
        _OpenSourceWaitEvent = New ManualResetEvent(True)
        _AudioBuffers = New List(Of AudioBuffer)
        _Peaks = New List(Of SmxTypes.SMX5Peak)
        _Loops = New List(Of SmxTypes.SmxLoop)
        _BufferDuration = Smx.AudioClientBufferSize

        ' cbSize counts the bytes of the extensible structure past the base WAVEFORMATEX. The
        ' output is fixed to 16-bit PCM here; rate, channel count and block size are filled in by
        ' OpenRenderDevice.
        _outputWaveFormat.Format.cbSize = CUShort(Marshal.SizeOf(GetType(SmxTypes.WAVEFORMATEXTENSIBLE)) - Marshal.SizeOf(GetType(SmxTypes.WAVEFORMATEX)))
        _outputWaveFormat.Format.wBitsPerSample = 16
        _outputWaveFormat.wValidBitsPerSample = 16
        _outputWaveFormat.Format.wFormatTag = &HFFFEUS
        _outputWaveFormat.dwChannelMask = 3
        _outputWaveFormat.SubFormat = MediaFoundation.Guids.KSDATAFORMAT_SUBTYPE_PCM
    End Sub

    ''' <summary>
    ''' Tears down the queue, peaks, loops, source and device and leaves the player Closed;
    ''' CloseInternal calls it last.
    ''' </summary>
    Private Sub Reset()
        EnterDebug()
        buffers_Clear()
        ' The Opus reader is not touched here; CloseAudioSource disposes it.
        If Not _IsUsingOpusReader Then
            _SourceReaderWrapper?.Dispose()
        End If
        ClearPeaks()
        ClearLoops()
        CloseAudioSource()
        CloseRenderDevice()
        _state = Smx.PlayerStateEnum.Closed
        ExitDebug()
    End Sub

    Private Sub OpenInternal(audioSource As String, sourceType As SmxTypes.AudioSourceTypeEnum, outputDevice As SmxDeviceInfo, channels As SmxTypes.SmxChannelsEnum, openTimeout As TimeSpan)
        EnterDebug()
        ' Saved so a failed open puts the player back into the state it had before.
        Dim currentState As Smx.PlayerStateEnum = _state
        Try

            If String.IsNullOrWhiteSpace(audioSource) Then
                Throw New ArgumentException("The Audio Source for the Media was not specified.")
            End If

            If outputDevice Is Nothing Then
                Throw New ArgumentException("No Output Device was specified.")
            End If

            If outputDevice.Type <> Smx.DeviceTypeEnum.Render Then
                Throw New ArgumentException($"The Output Device specified ({outputDevice.Name}) is not a render device.")
            End If

            ' IsDefined rejects numeric values cast to the enum that match none of its members.
            If [Enum].IsDefined(GetType(SmxTypes.AudioSourceTypeEnum), sourceType) = False Then
                Throw New ArgumentException($"The source type of the audio ({sourceType}) is not supported.")
            End If

            AppendDebug($"Opening '{audioSource}' on SMX {_smxChannels} on '{outputDevice.Name}'", DebugMode.Normal)

            ' Only a closed player can open; any other state throws and the catch restores that
            ' state.
            Select Case _state
                Case Smx.PlayerStateEnum.Closed
                    _state = Smx.PlayerStateEnum.Opening

                    ' The extension test is lower-cased, so ".OPUS" also selects the Opus reader;
                    ' streams and line input never use it.
                    _IsUsingOpusReader = (sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile AndAlso New FileInfo(audioSource).Extension.ToLower = ".opus")

                    ' Wait blocks this thread until the source exists, and wraps any failure in an
                    ' AggregateException, which the catch below rewraps as an IOException.
                    CreateSourceReaderAsync(audioSource, sourceType, openTimeout).Wait()

                    ' Must follow source creation, because the output sample rate is copied from
                    ' _sourceWaveFormat.
                    OpenRenderDevice(outputDevice, channels)

                    ' Each channel pair needs two device channels. For example channel pair 2
                    ' needs (2 + 1) * 2 = 6 channels, so a 4-channel device is rejected here.
                    If (CInt((channels) + 1) * 2) > _renderDeviceWaveFormat.nChannels Then
                        Throw New ArgumentException($"The Output Device ""{outputDevice.Name}"" does not support SMX Channel {channels}.")
                    End If

                    _sourceType = sourceType
                    _smxChannels = channels
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.None
                    _endReachedDescription = ""
                    _IsEOF = False
                    _audioEndReached = False
                    _startPosition.hVal = 0
                    _startPosition.vt = 0
                    ' For line input the first captured sample fixes the start time, and its
                    ' timestamps are rebased to zero in EnqueueSample.
                    If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                        _setStartTime = True
                    End If

                    _outputDevice = outputDevice

                    ' Set before the thread starts; in Opened the thread idles until a Cue.
                    _state = Smx.PlayerStateEnum.Opened

                    _playerThread = New Thread(AddressOf PlayerThread)
                    _playerThread.IsBackground = True
                    _playerThread.Start()
                    RaiseEvent Opened(Me, New SmxPlayerOpenedEventArgs(_audioSource, Duration))

                    ' Not awaited; stream metadata arrives later through the Metadata setter and
                    ' MetadataChanged.
                    AcquireMetadataAsync()

                Case Else
                    Throw New ArgumentException("The player is not closed.")
            End Select

        Catch ex As Exception
            ___BRDebug.Append2(DebugMode.Errors, $"({_playerNumber}) " & ex.Message)
            ' Releases whatever part of the source or device was already created.
            CloseAudioSource()
            CloseRenderDevice()

            _smxChannels = SmxTypes.SmxChannelsEnum.Channels01x02
            _sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile
            _state = currentState

            ' Failures from CreateSourceReaderAsync come through Task.Wait with an inner
            ' exception, so they surface as an IOException carrying the inner message; other
            ' failures are rethrown as they are.
            If ex.InnerException IsNot Nothing Then
                Throw New IOException($"The audio source or audio render device could not be opened: {ex.InnerException.Message}")
            Else
                Throw
            End If
        Finally
            ExitDebug()
        End Try
    End Sub

    ''' <summary>
    ''' Runs OpenInternal on its own above-normal-priority thread and returns a task that completes
    ''' when the open finishes or faults with its exception.
    ''' </summary>
    Public Function OpenAsync(audioSource As String, sourceType As SmxTypes.AudioSourceTypeEnum, outputDevice As SmxDeviceInfo, channels As SmxTypes.SmxChannelsEnum, openTimeout As TimeSpan) As Task
        EnterDebug()
        Dim tcs As New TaskCompletionSource(Of Task)
        Dim t As New Thread(
        Sub()
            Try
                OpenInternal(audioSource, sourceType, outputDevice, channels, openTimeout)
                tcs.SetResult(Nothing)
            Catch ex As Exception
                tcs.SetException(ex)
            End Try
        End Sub)
        t.Priority = ThreadPriority.AboveNormal
        t.Start()
        ExitDebug()
        Return tcs.Task
    End Function

    ''' <summary>
    ''' Creates the reader for the source and fills in the wave format, duration, CanSeek and
    ''' CanPause. Streams and non-Opus files go through the asynchronous source resolver, line input
    ''' through a capture device source, Opus files through SmxOpusReader; every branch except Opus
    ''' then wraps the media source in a SmxSourceReaderWrapper.
    ''' </summary>
    Private Async Function CreateSourceReaderAsync(url As String, sourceType As SmxTypes.AudioSourceTypeEnum, openTimeout As TimeSpan) As Task
        EnterDebug()
        Dim pCancelCookie As Object = Nothing
        Dim pStore As IPropertyStore = Nothing
        Dim pAttr As IMFAttributes = Nothing
        Dim pStorePtr As IntPtr
        ' COM pointer for this object as the resolver callback; the reference it holds is released
        ' in Finally.
        Dim pCallback As IntPtr = Marshal.GetComInterfaceForObject(Me, GetType(IMFAsyncCallback))
        ' A zero or negative timeout means the library default, Smx.OpenTimeout.
        If openTimeout <= TimeSpan.Zero Then
            openTimeout = Smx.OpenTimeout
        End If

        Try
            Marshal.ThrowExceptionForHR(NativeMethods.PSCreateMemoryPropertyStore(MediaFoundation.Guids.IID_IPropertyStore, pStorePtr))
            pStore = TryCast(Marshal.GetObjectForIUnknown(pStorePtr), IPropertyStore)

            ' The network properties are set only for streams, but the same store is also handed
            ' to the resolver for non-Opus files.
            If sourceType = SmxTypes.AudioSourceTypeEnum.AudioStream Then
                AddProperty(pStore, MediaFoundation.Guids.Attributes.MFNETSOURCE_AUTORECONNECTLIMIT, 0, VarEnum.VT_I4, Smx.MFNETSOURCE_AUTORECONNECTLIMIT)
                AddProperty(pStore, MediaFoundation.Guids.Attributes.MFNETSOURCE_BUFFERINGTIME, 0, VarEnum.VT_I4, CInt(Smx.MFNETSOURCE_BUFFERINGTIME.TotalSeconds))
                AddProperty(pStore, MediaFoundation.Guids.Attributes.MFNETSOURCE_MAXBUFFERTIMEMS, 0, VarEnum.VT_I4, Smx.MFNETSOURCE_MAXBUFFERTIMEMS)
                ' VB converts True to -1, so Math.Abs(CInt(...)) yields 1 for True and 0 for
                ' False.
                AddProperty(pStore, MediaFoundation.Guids.Attributes.MFNETSOURCE_ENABLE_PRIVATEMODE, 0, VarEnum.VT_I4, Math.Abs(CInt(Smx.MFNETSOURCE_ENABLE_PRIVATEMODE)))
                AddProperty(pStore, MediaFoundation.Guids.Attributes.MFNETSOURCE_THINNINGENABLED, 0, VarEnum.VT_I4, Math.Abs(CInt(Smx.MFNETSOURCE_THINNINGENABLED)))

                Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceResolver(_SourceResolver))
                ' Reset before starting the resolve so that only this resolve can release the
                ' wait.
                _OpenSourceWaitEvent.Reset()
                _SourceResolver.BeginCreateObjectFromURL(url, _resolverFlags, pStore, pCancelCookie, pCallback, IntPtr.Zero)
                ' Invoke signals only on success, so a failed resolve also ends here as a
                ' TimeoutException after the full timeout.
                If Not _OpenSourceWaitEvent.WaitOne(openTimeout) Then
                    _SourceResolver.CancelObjectCreation(pCancelCookie)
                    Throw New TimeoutException($"A timeout occurred ({openTimeout.ToString()}) while attempting to open the Media '{url}'")
                End If

                ' The presentation descriptor is kept because AcquireMetadataAsync needs it.
                _MediaSource.CreatePresentationDescriptor(_PresentationDescriptor)

                Dim pProvider As Object = Nothing
                ' A zero result means the source offers metadata; otherwise _MetadataProvider
                ' stays empty and AcquireMetadataAsync returns at once.
                If NativeMethods.MFGetService(_MediaSource, MediaFoundation.Guids.Services.MF_METADATA_PROVIDER_SERVICE, MediaFoundation.Guids.IID_IMFMetadataProvider, pProvider) = 0 Then
                    _MetadataProvider = DirectCast(pProvider, IMFMetadataProvider)
                End If

            ElseIf sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile Then
                ' The Opus reader supplies the format and duration itself, and seeking and pausing
                ' are always allowed for it.
                If _IsUsingOpusReader Then
                    _OpusReader = Await SmxOpusReader.CreateFromUrlAsync(url, openTimeout)
                    _CanSeek = True
                    _CanPause = True
                    _duration = _OpusReader.Duration
                    _sourceWaveFormat = _OpusReader.WaveFormat
                Else
                    Marshal.ThrowExceptionForHR(NativeMethods.MFCreateSourceResolver(_SourceResolver))
                    _OpenSourceWaitEvent.Reset()
                    _SourceResolver.BeginCreateObjectFromURL(url, _resolverFlags, pStore, pCancelCookie, pCallback, IntPtr.Zero)
                    If Not _OpenSourceWaitEvent.WaitOne(openTimeout) Then
                        _SourceResolver.CancelObjectCreation(pCancelCookie)
                        Throw New TimeoutException($"A timeout occurred ({openTimeout.ToString()}) while attempting to open the Media '{url}'")
                    End If
                End If

            ElseIf sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                ' For line input the url argument is the capture endpoint ID, and the device
                ' source is created synchronously without the resolver.
                Marshal.ThrowExceptionForHR(NativeMethods.MFCreateAttributes(pAttr, 2))
                pAttr.SetGUID(MediaFoundation.Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE, MediaFoundation.Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_GUID)
                pAttr.SetString(MediaFoundation.Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID, url)
                pAttr.SetUINT32(MediaFoundation.Guids.Attributes.MFT_HW_TIMESTAMP_WITH_QPC_Attribute, 1)
                Marshal.ThrowExceptionForHR(NativeMethods.MFCreateDeviceSource(pAttr, _MediaSource))
                _MediaSource.CreatePresentationDescriptor(_PresentationDescriptor)
            End If

            ' Every non-Opus source is read through the wrapper, which reports the format,
            ' seekability and duration.
            If Not _IsUsingOpusReader Then
                _SourceReaderWrapper = New SmxSourceReaderWrapper()
                _SourceReaderWrapper.MaxQueueDuration = MaxQueueDuration
                Marshal.ThrowExceptionForHR(_SourceReaderWrapper.OpenSource(_MediaSource, sourceType, Nothing))
                _sourceWaveFormat = _SourceReaderWrapper.WaveFormat
                _CanSeek = _SourceReaderWrapper.CanSeek
                _CanPause = _SourceReaderWrapper.CanPause
                _duration = _SourceReaderWrapper.Duration
            End If

            ' One peak per 50 ms: at 44100 Hz, 44100 / 20 = 2205 frames.
            _peakFrame = CInt(_sourceWaveFormat.nSamplesPerSec / 20)
            ' At 44100 Hz, 10,000,000 / 44100 = 226.76, stored as 227 ticks; at 48000 Hz it is
            ' 208.33, stored as 208.
            _ticksPerSample = CLng(TimeSpan.TicksPerSecond / _sourceWaveFormat.nSamplesPerSec)
            _audioSource = url
            _playedDuration = TimeSpan.Zero

        Catch ex As Exception
            ' Resets what the caller can see and releases the resolver and source before
            ' rethrowing.
            _CanSeek = False
            _CanPause = False
            _duration = TimeSpan.Zero
            FinalReleaseComObject(_SourceResolver, "_SourceResolver")
            FinalReleaseComObject(_MediaSource, "_MediaSource")
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            If pStorePtr <> IntPtr.Zero Then
                Marshal.Release(pStorePtr)
            End If
            Marshal.Release(pCallback)
            FinalReleaseComObject(pAttr, "pAttr")
            FinalReleaseComObject(pStore, "pStore")
            ExitDebug()
        End Try
    End Function

    ''' <summary>
    ''' Activates an audio client on the chosen endpoint, initialises it for 16-bit PCM at the
    ''' source rate, and obtains the render, clock, volume and session services. Any failure
    ''' releases what was acquired through CloseRenderDevice and rethrows.
    ''' </summary>
    Private Sub OpenRenderDevice(outputDevice As SmxDeviceInfo, channels As SmxTypes.SmxChannelsEnum)
        EnterDebug()

        Dim pClient As Object = Nothing
        Dim pDevice As IMMDevice = Nothing
        Dim pMixFormat As IntPtr = IntPtr.Zero
        Dim hr As Integer

        Try
            Smx.MMDeviceEnumerator.GetDevice(outputDevice.ID, pDevice)

            pDevice.Activate(MediaFoundation.Guids.IID_IAudioClient, CLS_CTX.INPROC_SERVER, IntPtr.Zero, pClient)
            _AudioClient = TryCast(pClient, IAudioClient)

            If _AudioClient Is Nothing Then
                Throw New InvalidOperationException($"Could not acquire the render device '{outputDevice.Name}'")
            End If

            ' The mix format is read only to learn how many channels the device has.
            _AudioClient.GetMixFormat(pMixFormat)

            _renderDeviceWaveFormat = CType(Marshal.PtrToStructure(pMixFormat, GetType(SmxTypes.WAVEFORMATEX)), SmxTypes.WAVEFORMATEX)

            ' Channel pair 0 always plays as plain stereo, even on a multichannel device.
            _UseSmx = _renderDeviceWaveFormat.nChannels > 2 AndAlso CInt(channels) > 0

            ' The stream runs at the source rate; AutoConvertPcm with SrcDefaultQuality lets the
            ' shared audio engine convert it to the device mix format.
            _outputWaveFormat.Format.nSamplesPerSec = _sourceWaveFormat.nSamplesPerSec

            ' Pair 0 opens a 2-channel stream; any other pair opens a stream as wide as the
            ' device, where the other pairs are left silent.
            _outputWaveFormat.Format.nChannels = CUShort(If(CInt(channels) = 0, 2, _renderDeviceWaveFormat.nChannels))
            ' Two bytes per channel: 8 channels give a 16-byte block and 4 Integers per frame,
            ' stereo gives 4 bytes and 1 Integer.
            _outputWaveFormat.Format.nBlockAlign = CUShort(_outputWaveFormat.Format.nChannels * (_outputWaveFormat.Format.wBitsPerSample / 8))
            _outputWaveFormat.Format.nAvgBytesPerSec = _outputWaveFormat.Format.nSamplesPerSec * _outputWaveFormat.Format.nBlockAlign

            _outputIntsPerFrame = _outputWaveFormat.Format.nBlockAlign / 4

            Dim ppv As Object = Nothing

            Dim flags As AudioClientStreamFlags = AudioClientStreamFlags.SrcDefaultQuality Or AudioClientStreamFlags.AutoConvertPcm
            ' The closure stores its result in hr, which is checked after it has run on whichever
            ' thread.
            Dim initAudioClient =
                    Sub()
                        hr = _AudioClient.Initialize(AUDCLNT_SHAREMODE.AUDCLNT_SHAREMODE_SHARED, flags, _BufferDuration.Ticks, 0, _outputWaveFormat.Format, Nothing)
                    End Sub
            ' Initialize runs on an STA thread; when the caller is not STA a temporary STA thread
            ' is started and joined.
            If Thread.CurrentThread.GetApartmentState <> ApartmentState.STA Then
                ___BRDebug.Append("Initialising AudioClient on a new STA thread.", DebugMode.Normal, DebugIndent.None)
                Dim staThread As New Thread(initAudioClient)
                staThread.SetApartmentState(ApartmentState.STA)
                staThread.Start()
                staThread.Join()
            Else
                initAudioClient()
            End If

            Marshal.ThrowExceptionForHR(hr)

            _AudioClient.GetService(MediaFoundation.Guids.IID_IAudioRenderClient, ppv)
            _AudioRenderClient = ppv

            _AudioClient.GetService(MediaFoundation.Guids.IID_IAudioClock, ppv)
            _AudioClock = DirectCast(ppv, IAudioClock)

            _AudioClient.GetService(MediaFoundation.Guids.IID_IAudioStreamVolume, ppv)
            _AudioStreamVolume = DirectCast(ppv, IAudioStreamVolume)

            ' The session control is optional: if it cannot be obtained or registered the error is
            ' ignored, and OnSessionDisconnected is then never called.
            Try
                _AudioClient.GetService(MediaFoundation.Guids.IID_IAudioSessionControl, ppv)
                _AudioSessionControl = DirectCast(ppv, IAudioSessionControl)
                _AudioSessionControl.RegisterAudioSessionNotification(Me)
            Catch ex As Exception
            End Try

            ' Cached so Position can turn clock positions into time without another call.
            _AudioClock.GetFrequency(_AudioClockFrequency)

            ' Reapplies the stored volume to the channel pair of this stream.
            SetVolume(_volume)

            ' A failed registration is only logged; OnDeviceStateChanged and OnDeviceRemoved then
            ' do not report device loss.
            hr = Smx.MMDeviceEnumerator.RegisterEndpointNotificationCallback(Me)
            _mmNotificationRegistered = (hr = 0)
            If Not _mmNotificationRegistered Then
                ___BRDebug.Append($"Failed to register rendering device for notification callback: 0x{hr.ToString("X8")} {Marshal.GetExceptionForHR(hr).Message}", DebugMode.Normal, DebugIndent.None)
            End If

            _renderDeviceOpen = True

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)

            CloseRenderDevice()
            Throw
        Finally

            ' The mix format memory comes from the audio client and is freed here in every case.
            Marshal.FreeCoTaskMem(pMixFormat)
            FinalReleaseComObject(pDevice, "pDevice")

            ExitDebug()

        End Try

    End Sub

    ''' <summary>
    ''' Releases the audio client and its services, drops both notification registrations and zeroes
    ''' the device format, so Position returns zero afterwards.
    ''' </summary>
    Private Sub CloseRenderDevice()
        EnterDebug()

        FinalReleaseComObject(_AudioClient, "_AudioClient")
        FinalReleaseComObject(_AudioRenderClient, "_AudioRenderClient")
        FinalReleaseComObject(_AudioClock, "_AudioClock")
        FinalReleaseComObject(_AudioStreamVolume, "_AudioStreamVolume")

        If _mmNotificationRegistered Then
            Smx.MMDeviceEnumerator.UnregisterEndpointNotificationCallback(Me)
            _mmNotificationRegistered = False
        End If

        If _AudioSessionControl IsNot Nothing Then
            Try
                _AudioSessionControl.UnregisterAudioSessionNotification(Me)
            Catch ex As Exception
                ___BRDebug.Append($"Did not unregister for Audio Session notifications: {ex.Message}", DebugMode.Normal, DebugIndent.None)
            End Try
            FinalReleaseComObject(_AudioSessionControl, "_AudioSessionControl")
        End If

        _AudioClockFrequency = 0

        _renderDeviceWaveFormat.cbSize = 0
        _renderDeviceWaveFormat.nAvgBytesPerSec = 0
        _renderDeviceWaveFormat.nBlockAlign = 0
        _renderDeviceWaveFormat.nChannels = 0
        _renderDeviceWaveFormat.nSamplesPerSec = 0
        _renderDeviceWaveFormat.wBitsPerSample = 0
        _renderDeviceWaveFormat.wFormatTag = 0

        _outputDevice = Nothing

        _renderDeviceOpen = False

        ExitDebug()

    End Sub

    Private Sub CreateThreadAffineComObjects()

    End Sub

    Private Sub FreeThreadAffineComObjects()
    End Sub

    ''' <summary>
    ''' Starts CueInternal on a new thread and returns a task for it; the lock covers only the
    ''' thread start, not the cue itself.
    ''' </summary>
    Public Function CueAsync() As Task
        SyncLock _commandLockObj
            EnterDebug()
            Dim tcs As New TaskCompletionSource(Of Task)
            Dim t As New Thread(
            Sub()
                Try
                    CueInternal()
                    tcs.SetResult(Nothing)
                Catch ex As Exception
                    tcs.SetException(ex)
                End Try
            End Sub)
            t.Start()
            ExitDebug()
            Return tcs.Task
        End SyncLock
    End Function

    ''' <summary>
    ''' Rewinds to the start and pre-reads audio into the queue. The state it ends in depends on the
    ''' state before: Paused stays Paused, Playing passes through Cued and starts again, anything
    ''' else ends as Cued.
    ''' </summary>
    Private Sub CueInternal()
        EnterDebug()
        Dim preCueState As Smx.PlayerStateEnum = _state
        Try
            _state = Smx.PlayerStateEnum.Cuing
            If Not _IsUsingOpusReader AndAlso _SourceReaderWrapper IsNot Nothing Then
                _SourceReaderWrapper.DoFlush()
            End If
            ' Called while the state is Cuing, so SeekInternal leaves the device stopped; it also
            ' resets the loop counters and sets _setStartTime.
            SeekInternal(TimeSpan.Zero)

            If Not _IsUsingOpusReader Then
                _SourceReaderWrapper.Start()
            End If
            ' Each ReadBuffer pulls at most one sample, so this queues up to Smx.CueBufferCount
            ' samples, fewer if the queue limit or the end is reached first.
            For i As Integer = 1 To Smx.CueBufferCount
                ReadBuffer()
            Next
            If preCueState = Smx.PlayerStateEnum.Paused Then
                _state = Smx.PlayerStateEnum.Paused
            ElseIf preCueState = Smx.PlayerStateEnum.Playing Then
                _state = Smx.PlayerStateEnum.Cued
                ' Not awaited; PlayAsync moves the state from Cued back to Playing.
                PlayAsync()
            Else
                _state = Smx.PlayerStateEnum.Cued
            End If
            RaiseEvent Cued(Me, New SmxPlayerCuedEventArgs)
        Catch ex As Exception
            ' On failure the state before the cue comes back and the exception reaches the
            ' CueAsync task.
            _state = preCueState
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            ExitDebug()
        End Try
    End Sub

    ''' <summary>
    ''' Body of the background player thread, which lives from open to close. Each pass, about every
    ''' millisecond, acts on _state: while Playing it checks loops, reads one sample, renders one
    ''' buffer and looks for end conditions; while Paused it only reads; Closed or Closing ends the
    ''' loop. Other states only wait.
    ''' </summary>
    Private Sub PlayerThread()
        EnterDebug()
        Dim hr As Integer
        Dim shouldContinue As Boolean = True
        Dim SleepBlock As New ManualResetEvent(False)
        Dim currentPosition As TimeSpan

        Dim mmcssEnabled As Boolean = Smx.UseMMCSS
        Dim mmcss As UInt32
        Dim ap As IntPtr
        Dim AudioEndReachedReason As SmxTypes.AudioEndReachedReasonEnum = SmxTypes.AudioEndReachedReasonEnum.None
        Dim doAudioEndReached As Boolean
        Dim eventRaised As Boolean
        _lastBufferRenderTime = Now
        ' Turning off eager COM cleanup is tried and skipped where the platform does not support
        ' it.
        Try : Thread.CurrentThread.DisableComObjectEagerCleanup() : Catch ex As PlatformNotSupportedException : End Try

        ' BeginThreadAffinity keeps this managed thread on one OS thread while it is registered
        ' with MMCSS.
        If mmcssEnabled Then
            Thread.BeginThreadAffinity()
            ap = NativeMethods.AvSetMmThreadCharacteristics(Smx.MMCSSClassName, mmcss)
            ' The returned value is compared with the three cases named in the messages; any other
            ' value counts as success and is later passed to AvRevertMmThreadCharacteristics.
            Select Case ap.ToInt32
                Case 1550
                    ' Task name invalid.
                    ___BRDebug.Append($"Renderer: Not using MMCSS as Task Name '{Smx.MMCSSClassName}' is invalid.", DebugMode.Normal, DebugIndent.None)
                    mmcssEnabled = False
                Case 1314
                    ___BRDebug.Append($"Renderer: Not using MMCSS as privilege not held.", DebugMode.Normal, DebugIndent.None)
                    mmcssEnabled = False
                Case 1551
                    ___BRDebug.Append($"Renderer: Not using MMCSS as Task Index is invalid.", DebugMode.Normal, DebugIndent.None)
                    mmcssEnabled = False
                Case Else
                    ___BRDebug.Append($"Renderer: Using MMCSS Task Name '{Smx.MMCSSClassName}'", DebugMode.Normal, DebugIndent.None)
            End Select
            If Not mmcssEnabled Then
                Thread.EndThreadAffinity()
            End If
        Else
            ___BRDebug.Append($"Renderer: Not using MMCSS as {NameOf(Smx.UseMMCSS)} is not set.", DebugMode.Normal, DebugIndent.None)
        End If

        Do
            If Not _dumpingLoop Then

                Select Case _state
                    Case Smx.PlayerStateEnum.Playing

                        eventRaised = False
                        ' A seek clears _audioEndReached, so the end is reported again.
                        doAudioEndReached = _audioEndReached
                        ' Read once so loop checks and the MaxDuration test use the same position.
                        currentPosition = Position

                        ' Loops are checked before reading so that the clock offset changes before
                        ' the next buffer is written.
                        CheckLoops(currentPosition)

                        ReadBuffer()

                        ' Written after the read, so a buffer read in this pass can be rendered in
                        ' the same pass.
                        hr = RenderNextBuffer()

                        ' This result from the render client is reported as an invalidated device,
                        ' ahead of every other end condition.
                        If hr = &H88890004 Then
                            AudioEndReachedReason = SmxTypes.AudioEndReachedReasonEnum.DeviceInvalidated
                            _endReachedDescription = "Render Device Invalidated"
                            eventRaised = True
                        ElseIf _MaxDuration > TimeSpan.Zero AndAlso currentPosition >= _MaxDuration Then
                            AudioEndReachedReason = SmxTypes.AudioEndReachedReasonEnum.MaxDuration
                            _endReachedDescription = "MaxDuration reached"
                            eventRaised = True

                        Else

                            ' Reasons set by the device callbacks end playback at once, without
                            ' waiting for the queue to drain.
                            Select Case _endReachedReason
                                Case SmxTypes.AudioEndReachedReasonEnum.RenderDeviceError
                                    _endReachedDescription = $"Render Device Error (0x{hr.ToString("X8")})"
                                    AudioEndReachedReason = _endReachedReason
                                    eventRaised = True

                                Case SmxTypes.AudioEndReachedReasonEnum.DeviceRemoved
                                    AudioEndReachedReason = _endReachedReason
                                    _endReachedDescription = "Render Device Removed"
                                    eventRaised = True
                                Case Else
                                    ' Other end reasons, including end of source and session loss,
                                    ' wait until the queue is empty and the device has played out
                                    ' everything.
                                    If buffers_GetCount() = 0 Then
                                        Dim numFramesPadding As UInt32

                                        hr = _AudioClient.GetCurrentPadding(numFramesPadding)
                                        If hr = &H88890004 Then
                                            AudioEndReachedReason = SmxTypes.AudioEndReachedReasonEnum.DeviceInvalidated
                                            _endReachedDescription = "Render Device Invalidated"
                                            eventRaised = True
                                        ElseIf numFramesPadding <= 0 Then
                                            ' Starvation needs a positive threshold. With a 2 s
                                            ' threshold and a 0.1 s client buffer, it is reported
                                            ' once more than 2.1 s have passed since the last
                                            ' write with nothing queued or pending.
                                            If Smx.StarvationThreshold > TimeSpan.Zero AndAlso _lastBufferRenderTime + Smx.StarvationThreshold + Smx.AudioClientBufferSize < Now Then
                                                AudioEndReachedReason = SmxTypes.AudioEndReachedReasonEnum.Starvation
                                                _endReachedDescription = "Starvation"
                                                eventRaised = True
                                            Else
                                                ' Without the EOF flag an empty queue only means the
                                                ' reader is behind, so the loop keeps trying.
                                                If _IsEOF Then
                                                    Thread.Sleep(CInt(_lastBufferDuration.TotalMilliseconds))
                                                    If _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.EndOfSource AndAlso Smx.PostRenderWait > TimeSpan.Zero Then
                                                        ___BRDebug.Append($"Renderer: PostRenderWait is set, waiting for {Smx.PostRenderWait}", DebugMode.Normal, DebugIndent.None)
                                                        SleepBlock.WaitOne(Smx.PostRenderWait)
                                                    End If

                                                    ' The reason is whatever marked the end:
                                                    ' EndOfSource, SourceError or one of the session
                                                    ' reasons.
                                                    AudioEndReachedReason = _endReachedReason
                                                    eventRaised = True
                                                End If
                                            End If
                                        End If
                                    End If
                            End Select
                        End If

                    ' While paused the queue keeps filling up to MaxQueueDuration, so playback
                    ' resumes from full buffers.
                    Case Smx.PlayerStateEnum.Paused
                        eventRaised = False
                        ReadBuffer()

                    ' The loop ends on Closed or Closing; only a close started through CloseAsync
                    ' carries FromCloseMethod and reports it as the end reason.
                    Case Smx.PlayerStateEnum.Closed, Smx.PlayerStateEnum.Closing
                        If _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.FromCloseMethod Then
                            AudioEndReachedReason = _endReachedReason
                            _endReachedDescription = "Player is being closed"
                            eventRaised = True
                        End If
                        shouldContinue = False
                End Select
            End If
            ' AudioEndReached is raised at most once until a seek clears _audioEndReached. Later
            ' end conditions are ignored.
            If eventRaised AndAlso Not doAudioEndReached Then
                _audioEndReached = True
                eventRaised = False
                doAudioEndReached = True
                AppendDebug("Raising AudioEndReached event", DebugMode.Normal)
                RaiseEvent AudioEndReached(Me, New SmxPlayerAudioEndReachedEventArgs(AudioEndReachedReason, _endReachedDescription, Position))
            End If
            If shouldContinue Then
                ' The one-millisecond wait paces the loop.
                SleepBlock.WaitOne(1)
            End If
        Loop While shouldContinue

        ' MMCSS is left only if it was entered, balancing the earlier BeginThreadAffinity.
        If mmcssEnabled Then
            NativeMethods.AvRevertMmThreadCharacteristics(ap)
            Thread.EndThreadAffinity()
        End If
        SleepBlock.Dispose()
        ExitDebug()
    End Sub

    ''' <summary>
    ''' Writes the front queued buffer to the device. Returns 1 when the queue is empty, 0 when the
    ''' buffer was written and dequeued, a failure code when the device has no room (the buffer
    ''' stays queued for the next pass), or the HResult of any exception.
    ''' </summary>
    Private Function RenderNextBuffer() As Integer
        Dim hr As Integer = 1

        Dim currentPadding As UInt32
        Dim pData As IntPtr

        Dim buffer As AudioBuffer = Nothing

        Try
            ' Held until the buffer is written and dequeued, so a seek can't clear the queue and
            ' reset the device between the two (the old buffer would play after the seek).
            SyncLock _AudioBuffers

            buffers_GetFront(buffer)

            If buffer Is Nothing Then
                Return hr
            End If

            hr = _AudioClient.GetCurrentPadding(currentPadding)

            Marshal.ThrowExceptionForHR(hr)

            ' Each Integer is 4 bytes, so frames = Integers * 4 / block size; stereo gives one
            ' frame per Integer, 8 channels one frame per 4 Integers.
            Dim numOfFrames As UInt32 = (buffer.Data.Length * 4) / _outputWaveFormat.Format.nBlockAlign

            ' Free space is the requested buffer length in frames minus the padding. With 0.1 s at
            ' 48000 Hz (4800 frames) and 3000 frames pending, 1800 frames fit, so a 2400-frame
            ' buffer waits.
            If Not (((_BufferDuration.TotalSeconds * _outputWaveFormat.Format.nSamplesPerSec) - currentPadding) >= numOfFrames) Then
                Return &H88890006
            End If

            hr = _AudioRenderClient.GetBuffer(numOfFrames, pData)

            If hr = 0 Then

                ' Copies all Integers of the buffer, which is exactly numOfFrames * block size
                ' bytes.
                Marshal.Copy(buffer.Data, 0, pData, buffer.Data.Length)
                _AudioRenderClient.ReleaseBuffer(numOfFrames, AudioClientBufferFlags.None)
                _lastBufferRenderTime = Now

                ' The buffer leaves the queue only after a successful write, so a failed GetBuffer
                ' retries the same audio.
                buffers_RemoveFront()
                _lastBufferDuration = buffer.Duration

            End If
            End SyncLock

        Catch ex As Exception
            ' Exceptions become return codes, so the player thread sees an invalidated device here
            ' too.
            hr = ex.HResult
            ___BRDebug.Append2(DebugMode.Verbose, $"RenderNextBuffer: 0x{ex.HResult.ToString("X8")}: {ex.Message}")
        End Try
        Return hr

    End Function

    ''' <summary>
    ''' Pulls at most one sample from the active reader into the queue, unless the source has ended
    ''' or the queue already holds MaxQueueDuration; exceptions are swallowed and the next pass
    ''' tries again.
    ''' </summary>
    Private Sub ReadBuffer()
        Try
            If _IsEOF Then
                Return
            End If

            If _QueuedDuration >= MaxQueueDuration Then
                Return
            End If

            If _IsUsingOpusReader Then
                If _OpusReader IsNot Nothing Then
                    ' The Opus sample is passed on even when empty; EnqueueSample ignores an empty
                    ' sample.
                    EnqueueSample(_OpusReader.GetSample())
                End If
            Else
                If _SourceReaderWrapper IsNot Nothing Then
                    Dim sample As SmxSampleInfo = _SourceReaderWrapper.GetSample
                    If sample IsNot Nothing Then
                        EnqueueSample(sample)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stops the device only when Playing and completes with 0; any other state completes with 1011
    ''' and changes nothing. The device keeps its pending audio, so PlayAsync resumes where it
    ''' stopped.
    ''' </summary>
    Public Function PauseAsync() As Task(Of Integer)
        SyncLock _commandLockObj
            EnterDebug()
            Dim tcs As New TaskCompletionSource(Of Integer)
            Dim t As New Thread(
            Sub()
                Try

                    Dim hr As Integer = 0
                    If _state = Smx.PlayerStateEnum.Playing Then
                        hr = _AudioClient.Stop
                        Marshal.ThrowExceptionForHR(hr)

                        ' Line input discards captured and queued audio and stops reading, so a
                        ' resume starts from live input instead of old audio.
                        If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                            _SourceReaderWrapper.ReadingEnabled = False
                            _SourceReaderWrapper.ClearSamples()

                            buffers_Clear()
                        End If

                        _state = Smx.PlayerStateEnum.Paused
                        RaiseEvent Paused(Me, New SmxPlayerPausedEventArgs)

                    Else
                        hr = 1011
                    End If
                    tcs.SetResult(hr)

                Catch ex As Exception
                    AppendDebug($"0x{ex.HResult.ToString("X8")} : {ex.Message}", DebugMode.Errors)
                    tcs.SetException(ex)
                End Try
            End Sub)
            t.Start()
            ExitDebug()
            Return tcs.Task
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts the device from Cued or Paused and completes with the Start result; any other state
    ''' completes with 0 and does nothing, so after StopAsync a CueAsync is needed before playing
    ''' again.
    ''' </summary>
    Public Function PlayAsync() As Task(Of Integer)
        SyncLock _commandLockObj
            EnterDebug()
            Dim tcs As New TaskCompletionSource(Of Integer)
            Dim t As New Thread(
            Sub()
                Try
                    Dim hr As Integer = 0

                    Select Case _state
                        Case Smx.PlayerStateEnum.Cued, Smx.PlayerStateEnum.Paused

                            ' Line input drops audio captured while paused and re-enables reading
                            ' before the device starts.
                            If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                                _SourceReaderWrapper.ClearSamples()

                                buffers_Clear()

                                _SourceReaderWrapper.ReadingEnabled = True
                            End If

                            ' Restarting the timer keeps the time spent paused from counting as
                            ' starvation.
                            _lastBufferRenderTime = Now

                            hr = _AudioClient.Start

                            ' The state changes and Started is raised only when Start succeeds.
                            If hr = 0 Then
                                _state = Smx.PlayerStateEnum.Playing
                                RaiseEvent Started(Me, New SmxPlayerStartedEventArgs())

                            End If

                    End Select

                    tcs.SetResult(hr)

                Catch ex As Exception
                    AppendDebug($"0x{ex.HResult.ToString("X8")} : {ex.Message}", DebugMode.Errors)
                    tcs.SetException(ex)
                End Try
            End Sub)
            t.Start()
            ExitDebug()
            Return tcs.Task
        End SyncLock
    End Function

    ''' <summary>
    ''' Clamps to 0..1 and sets the same volume on both channels of the pair in use. Returns 1 and
    ''' keeps _volume when no stream volume exists, so a Volume set before opening is not stored.
    ''' </summary>
    Private Function SetVolume(newVolume As Single) As Integer
        Dim hr As Integer = 1
        If _AudioStreamVolume IsNot Nothing Then
            ' The pair index doubled gives the left channel: pair 2 sets channels 4 and 5, pair 0
            ' sets channels 0 and 1.
            Dim channelIndex As UInt32 = CInt(_smxChannels) * 2
            newVolume = Math.Min(Math.Max(newVolume, 0.0), 1.0)
            hr = _AudioStreamVolume.SetChannelVolume(channelIndex, newVolume)
            ' _volume follows the first channel; the right channel result is returned but does not
            ' undo it.
            If hr = 0 Then
                hr = _AudioStreamVolume.SetChannelVolume((channelIndex + 1), newVolume)
                _volume = newVolume
            End If
        End If
        Return hr
    End Function

    ''' <summary>
    ''' The position is ByRef: on return it holds the clamped, aligned position that was actually
    ''' used.
    ''' </summary>
    Public Function Seek(ByRef position As TimeSpan) As Integer
        Return SeekInternal(position, fromLoopEvent:=False, flushReader:=True)
    End Function

    ''' <summary>
    ''' Repositions the source and restarts the device clock. Returns 1036 when the source cannot
    ''' seek, 1011 when a seek is already running, otherwise the last device call result; exceptions
    ''' are logged and only restore the state.
    ''' </summary>
    Private Function SeekInternal(ByRef seekPosition As TimeSpan, Optional fromLoopEvent As Boolean = False, Optional flushReader As Boolean = True) As Integer
        ___BRDebug.EnterMethod(DebugMode.Maximum)

        Dim Hr As Integer = 0
        Dim currentState As Smx.PlayerStateEnum = _state

        Try
            If Not _CanSeek Then
                Hr = 1036

            ElseIf _state = Smx.PlayerStateEnum.Seeking Then
                Hr = 1011
            Else

                _state = Smx.PlayerStateEnum.Seeking

                ' The reader is stopped first so no new samples are queued while the device and
                ' queue are being emptied.
                If Not _IsUsingOpusReader Then
                    _SourceReaderWrapper.Stop
                End If

                Dim currentPosition As TimeSpan = Position

                ' Stop and Reset empty the device buffer and restart its clock at zero.
                ' _ClockOffset is cleared to match. The queue is held until it is cleared, while
                ' no buffer is being rendered.
                SyncLock _AudioBuffers
                Hr = _AudioClient.Stop()
                Hr = _AudioClient.Reset

                _ClockOffset = 0

                ' RollSilence itself runs Start, a silent write, Stop and Reset on the already
                ' reset client.
                RollSilence(Smx.SilenceFlushDuration)

                ClearPeaks()

                ' Targets too close to the end are pulled back: with a 60 s source, seeking to 65
                ' s lands at 60 s minus Smx.MaxSeekBeforeAudioEnd.
                If _duration > TimeSpan.Zero AndAlso seekPosition >= _duration - Smx.MaxSeekBeforeAudioEnd Then
                    seekPosition = _duration - Smx.MaxSeekBeforeAudioEnd
                End If

                buffers_Clear()
                End SyncLock

                ' The target passes through AlignDownLong with _ticksPerSample, and anything below
                ' zero becomes zero.
                seekPosition = TimeSpan.FromTicks(AlignDownLong(seekPosition.Ticks, _ticksPerSample))
                If seekPosition < TimeSpan.Zero Then
                    seekPosition = TimeSpan.Zero
                End If

                ___BRDebug.Append($"Seeking to {seekPosition}", DebugMode.Maximum, DebugIndent.None)

                Dim finalSeekPosInTicks As TimeSpan = seekPosition
                ' Provisional start; because _setStartTime is set, the timestamp of the first
                ' sample read after the seek replaces it.
                _startPosition.hVal = finalSeekPosInTicks.Ticks
                _setStartTime = True

                SetSourceReaderPosition(finalSeekPosInTicks)
                seekPosition = finalSeekPosInTicks

                ' A seek asked for by the caller resets the counters of every loop; seeks marked
                ' fromLoopEvent keep them.
                If Not fromLoopEvent Then
                    For i As Integer = 0 To _Loops.Count - 1
                        _Loops(i).RepeatsAdditional = 0
                        _Loops(i).RepeatsRead = 0
                        _Loops(i).RepeatsDone = 0
                        _Loops(i).CurrentIteration = 0
                        _Loops(i).ExitedType = Smx.LoopExitedType.None
                    Next

                    ' If the target lies outside the active loop, the loop is left with
                    ' ExitedEarly and LoopEnded is raised.
                    If _ActiveLoop <> -1 Then
                        _Loops(_ActiveLoop).RepeatsRead = 0
                        _Loops(_ActiveLoop).RepeatsDone = 0

                        If seekPosition < _Loops(_ActiveLoop).Start OrElse seekPosition > _Loops(_ActiveLoop).End Then
                            LeaveLoop(_ActiveLoop, Smx.LoopExitedType.ExitedEarly)
                        End If
                    End If

                End If

                ' Clearing both flags lets reading resume and lets AudioEndReached be raised again
                ' later.
                _IsEOF = False
                _audioEndReached = False

                If Not _IsUsingOpusReader Then
                    _SourceReaderWrapper.Start()
                End If

                ' Only a seek made while Playing restarts the device; from Paused or Cued it stays
                ' stopped.
                If currentState = Smx.PlayerStateEnum.Playing Then
                    Hr = _AudioClient.Start()
                End If

                ' A close that started during the seek keeps its Closing or Closed state.
                If _state <> Smx.PlayerStateEnum.Closed AndAlso _state <> Smx.PlayerStateEnum.Closing Then
                    _state = currentState
                End If
            End If

        Catch ex As Exception
            _state = currentState
            ___BRDebug.AppendException(DebugMode.Maximum, ex)
        Finally
            ___BRDebug.ExitMethod(DebugMode.Maximum)
        End Try

        Return Hr
    End Function

    ''' <summary>
    ''' Moves the active reader to the position; the wrapper is also started again. Errors are
    ''' logged and not passed on.
    ''' </summary>
    Private Sub SetSourceReaderPosition(position As TimeSpan)

        ___BRDebug.EnterMethod(DebugMode.Verbose, $"Seeking source to {position}")

        Try
            Dim Hr As Integer = 1
            If _IsUsingOpusReader Then
                _OpusReader.Seek(position)
            Else
                _SourceReaderWrapper.SetPosition(position)
                _SourceReaderWrapper.Start()
            End If

            If Hr = 0 Then
                _IsEOF = False
            End If

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        Finally
            ___BRDebug.ExitMethod(DebugMode.Maximum)
        End Try

    End Sub

    ''' <summary>
    ''' Empties the peak list under its own lock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub ClearPeaks()
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        SyncLock _Peaks
            _Peaks.Clear()
        End SyncLock
        ___BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub

    ''' <summary>
    ''' Drops peaks more than 5 s behind Position, except those tagged with the active loop index;
    ''' within the first 5 s nothing is removed.
    ''' </summary>
    Private Sub RemovePeaks()
        Dim removeBefore As TimeSpan = Position - TimeSpan.FromSeconds(5)

        If removeBefore <= TimeSpan.Zero Then
            Return
        End If

        SyncLock _Peaks
            For i As Integer = _Peaks.Count - 1 To 0 Step -1
                Dim peak As SmxTypes.SMX5Peak = _Peaks(i)
                If peak.LoopIndex <> _ActiveLoop AndAlso peak.Timestamp < removeBefore Then
                    _Peaks.RemoveAt(i)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the given length of silence to the device with Start, a silent buffer, Stop and
    ''' Reset; zero or negative lengths do nothing and errors are ignored.
    ''' </summary>
    Private Sub RollSilence(duration As TimeSpan)
        If duration <= TimeSpan.Zero Then
            Return
        End If

        ' TicksToFrames turns the length into frames at the output rate and block size.
        Dim numFrames As Integer = TicksToFrames(duration.Ticks, _outputWaveFormat.Format.nSamplesPerSec, _outputWaveFormat.Format.nBlockAlign)

        Try
            Dim pData As IntPtr

            _AudioClient.Start()

            If _AudioRenderClient.GetBuffer(numFrames, pData) = 0 Then
                _AudioRenderClient.ReleaseBuffer(numFrames, AudioClientBufferFlags.AUDCLNT_BUFFERFLAGS_SILENT)
            End If
            _AudioClient.Stop()
            _AudioClient.Reset()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs CloseInternal on a new thread with FromCloseMethod as the reason and lets the player
    ''' thread be joined; the task returns its code.
    ''' </summary>
    Public Function CloseAsync() As Task(Of Integer)
        EnterDebug()
        SyncLock _commandLockObj
            Dim tcs As New TaskCompletionSource(Of Integer)
            Dim t As New Thread(
            Sub()
                Try
                    Dim Hr As Integer = CloseInternal(SmxTypes.AudioEndReachedReasonEnum.FromCloseMethod, joinPlayerThread:=True)
                    tcs.SetResult(Hr)
                Catch ex As Exception
                    AppendDebug($"Error closing player: 0x{ex.HResult.ToString("X8")} : {ex.Message}", DebugMode.Errors)
                    tcs.SetException(ex)
                End Try
            End Sub)
            t.Start()
            Return tcs.Task
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes in a fixed order: mark Closing, let the player thread exit, log, stop, release
    ''' everything, raise Closed. A player already Closed or Closing is left alone, and the result
    ''' is always 0.
    ''' </summary>
    Private Function CloseInternal(reason As SmxTypes.AudioEndReachedReasonEnum, joinPlayerThread As Boolean) As Integer
        ___BRDebug.EnterMethod(DebugMode.Errors, $"Close reason: {reason}")
        If _state <> Smx.PlayerStateEnum.Closed AndAlso _state <> Smx.PlayerStateEnum.Closing Then
            _endReachedReason = reason
            _state = Smx.PlayerStateEnum.Closing

            ' Read before anything resets the device clock; AddCloseEventToEventLog, which runs
            ' before StopInternal, reports this value.
            _playedDuration = Position

            AppendDebug($"Played : {_playedDuration.ToString}", DebugMode.Normal)

            AppendDebug("Joining render thread", DebugMode.Normal)
            ' The thread sees Closing on its next pass and exits, first raising AudioEndReached
            ' with FromCloseMethod when no end has been raised yet; the wait is capped at 4
            ' seconds.
            If joinPlayerThread AndAlso _playerThread IsNot Nothing Then
                _playerThread.Join(TimeSpan.FromSeconds(4))
            End If
            AppendDebug("Render thread joined", DebugMode.Normal)

            AddCloseEventToEventLog()
            ' StopInternal sees Closing, stops the device, raises Stopped and sets Opened; Reset
            ' then releases everything and sets Closed.
            StopInternal()
            Reset()

            AppendDebug("Raising Closed event", DebugMode.Normal)
            RaiseEvent Closed(Me, New SmxPlayerClosedEventArgs)
        End If
        ExitDebug()
        Return 0
    End Function

    ''' <summary>
    ''' Writes a warning to the Application event log when a player closes for any reason other than
    ''' None, EndOfSource or MaxDuration.
    ''' </summary>
    Private Sub AddCloseEventToEventLog()
        ' Smx.LastLoggedEventTime is shared, so at most one entry is written per 10 minutes;
        ' failures to write are ignored and leave the time unchanged.
        If Smx.EnableEventLogging AndAlso Smx.LastLoggedEventTime + TimeSpan.FromMinutes(10) < Now Then
            Select Case _endReachedReason
                Case SmxTypes.AudioEndReachedReasonEnum.None, SmxTypes.AudioEndReachedReasonEnum.EndOfSource, SmxTypes.AudioEndReachedReasonEnum.MaxDuration
                Case Else
                    Try
                        Using el As New EventLog("Application", ".", _appName)
                            el.WriteEntry($"Player {_playerNumber} was closed prematurely for the following reason: {_endReachedReason.ToString()}.  The audio source was '{_audioSource}'.  The played duration was {_playedDuration.ToString}.", EventLogEntryType.Warning, 350)
                        End Using
                        Smx.LastLoggedEventTime = Now
                    Catch ex As Exception
                    End Try
            End Select
        End If
    End Sub

    ''' <summary>
    ''' MaxDuration takes precedence over the length of the source whenever it is positive.
    ''' </summary>
    Public ReadOnly Property Duration As TimeSpan
        Get
            Dim result As TimeSpan

            If MaxDuration > TimeSpan.Zero Then
                result = MaxDuration
            Else
                result = _duration
            End If

            Return result

        End Get
    End Property

    Public ReadOnly Property SourceFrequency As UInt32
        Get
            Return _sourceWaveFormat.nSamplesPerSec
        End Get
    End Property

    Public ReadOnly Property OutputFrequency As UInt32
        Get
            Return _outputWaveFormat.Format.nSamplesPerSec
        End Get
    End Property

    ''' <summary>
    ''' For files and streams: start position plus device clock time minus _ClockOffset; for line
    ''' input only the device clock time. Returns zero when no device is open, the clock call fails
    ''' or anything throws.
    ''' </summary>
    Public ReadOnly Property Position As TimeSpan
        Get

            Try

                If Not _renderDeviceOpen Then
                    Return TimeSpan.Zero
                End If

                If _AudioClock Is Nothing Then
                    Return TimeSpan.Zero
                End If

                Dim clockPosition As UInt64
                Dim devicePosition As UInt64

                Dim hr As Integer = _AudioClock.GetPosition(clockPosition, devicePosition)
                If hr = 0 Then
                    Dim result As TimeSpan

                    ' Clock units divided by the frequency give seconds: 96,000 units at a
                    ' frequency of 48,000 give 2 s.
                    Dim clockPositionsInTicks As TimeSpan = TimeSpan.FromSeconds(clockPosition / _AudioClockFrequency)
                    If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                        result = clockPositionsInTicks

                    Else
                        Dim startPosAsTimeSpan As TimeSpan = TimeSpan.FromTicks(_startPosition.hVal)
                        Dim clockPositionalTicks As TimeSpan = TimeSpan.FromTicks(_ClockOffset)
                        ' After a seek to 30 s, 5 s of device time and one repeat of a 4 s loop,
                        ' Position is 30 + 5 - 4 = 31 s.
                        result = startPosAsTimeSpan + clockPositionsInTicks - clockPositionalTicks

                    End If

                    Return result

                End If
            Catch ex As Exception
            End Try

            Return TimeSpan.Zero
        End Get
    End Property

    Public Property Volume As Single
        Get
            Return _volume
        End Get
        Set(value As Single)
            ' SetVolume ignores the value when no device is open, so the getter keeps returning
            ' the old volume.
            SetVolume(Math.Max(Math.Min(value, 1.0), 0.0))
        End Set
    End Property

    Public ReadOnly Property State As Smx.PlayerStateEnum
        Get
            Return _state
        End Get
    End Property

    ''' <summary>
    ''' Adds a loop to an audio file while the player is Opened or Cued; the new Reference is
    ''' returned through reference, and loopStart may be moved earlier.
    ''' </summary>
    Public Sub AddLoop(ByRef loopStart As TimeSpan, loopDuration As TimeSpan, repeats As UInt32, ByRef reference As Integer)
        EnterDebug()
        Try
            Select Case _state
                Case Smx.PlayerStateEnum.Opened, Smx.PlayerStateEnum.Cued
                    Select Case _sourceType
                        Case SmxTypes.AudioSourceTypeEnum.AudioFile

                            ' The limits are checked in this order: loop count, minimum and
                            ' maximum length, at least one and at most Smx.MaxLoopRepeats repeats.
                            If _Loops.Count = Smx.MaxLoops Then
                                Throw New InvalidOperationException($"There are already {Smx.MaxLoops} loops in this audio.")
                            Else
                                If loopDuration < Smx.MinLoopDuration Then
                                    Throw New InvalidOperationException($"The loop is shorter than the minimum duration of {Smx.MinLoopDuration}.")
                                ElseIf loopDuration > Smx.MaxLoopDuration Then
                                    Throw New InvalidOperationException($"The loop is longer than the maximum duration of {Smx.MaxLoopDuration}.")
                                ElseIf repeats < 1 Then
                                    Throw New InvalidOperationException($"The loop must have at least one iteration.")
                                ElseIf repeats > Smx.MaxLoopRepeats Then
                                    Throw New InvalidOperationException($"The loop cannot have more than {Smx.MaxLoopRepeats} iterations.")

                                Else
                                    ' Loops are moved earlier so they end at least
                                    ' Smx.MinLoopEndBeforeAudioEnd before the end: with a 180 s
                                    ' source and a 1 s margin, a 10 s loop asked for at 175 s
                                    ' moves to 169–179 s.
                                    If (loopStart + loopDuration) > _duration - Smx.MinLoopEndBeforeAudioEnd Then
                                        loopStart = (_duration - Smx.MinLoopEndBeforeAudioEnd) - loopDuration
                                    End If

                                    ' References are one more than the list count, so they start
                                    ' at 1; ClearLoops lets numbering start again.
                                    Dim Ref As Integer = _Loops.Count + 1
                                    Dim loopEntry As New SmxTypes.SmxLoop
                                    loopEntry.ExitedType = Smx.LoopExitedType.None
                                    loopEntry.RepeatsAdditional = 0
                                    loopEntry.RepeatsDone = 0
                                    loopEntry.RepeatsRead = 0
                                    loopEntry.HavePeaks = False
                                    loopEntry.Start = loopStart
                                    loopEntry.End = (loopStart + loopDuration)
                                    loopEntry.RepeatCount = repeats
                                    loopEntry.Reference = Ref
                                    loopEntry.IsEnabled = True

                                    _Loops.Add(loopEntry)

                                    ___BRDebug.Append($"Added loop from {loopStart} to {loopDuration} with {repeats} iterations.", DebugMode.Normal, DebugIndent.None)

                                    reference = Ref

                                End If
                            End If

                        Case Else
                            Throw New InvalidOperationException("Loops cannot be added to this audio source type.")
                    End Select

                Case Else
                    Throw New InvalidOperationException($"Loops cannot be added while the player is in the {_state} state.")
            End Select
        Catch ex As Exception
            ___BRDebug.Append2(DebugMode.Errors, $"Failed to add loop:{ex.Message}")
            Throw
        Finally
            ExitDebug()
        End Try
    End Sub

    ''' <summary>
    ''' Enables or disables the first loop with the given Reference; an unknown Reference changes
    ''' nothing. No value is assigned, so it always returns 0.
    ''' </summary>
    Public Function EnableLoop(loopReference As Integer, enable As Boolean) As Integer
        For i As Integer = 0 To _Loops.Count - 1
            If _Loops(i).Reference = loopReference Then
                _Loops(i).IsEnabled = enable
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Compares the playback position with each enabled loop, once per player pass. It enters a
    ''' loop when playback is inside one and no loop is active. When playback passes the end of the
    ''' active loop it either starts another pass or leaves it.
    ''' </summary>
    Private Sub CheckLoops(currentPosition As TimeSpan)
        ' Nothing is checked during a seek, before the new start time is known, or while ExitLoop
        ' is working.
        If _state = Smx.PlayerStateEnum.Seeking OrElse _setStartTime OrElse _dumpingLoop Then
            Return
        End If

        For i As Integer = 0 To _Loops.Count - 1
            With _Loops(i)
                If .IsEnabled Then
                    ' Only a loop that has not been exited is entered; after it ends, it is
                    ' entered again only once a caller seek resets ExitedType.
                    If _ActiveLoop = -1 AndAlso .ExitedType = Smx.LoopExitedType.None AndAlso currentPosition >= .Start AndAlso currentPosition < .End Then
                        EnterLoop(i)
                    ElseIf currentPosition >= .End AndAlso _ActiveLoop = i Then
                        _Loops(i).RepeatsDone += 1
                        ' With RepeatCount 3 and no early exit: at the first end RepeatsDone is 1
                        ' < 3, at the second 2 < 3, so two more passes follow; at the third end 3
                        ' = 3 and the loop is left with PlayedToEnd, three passes in all.
                        If .ExitedType = Smx.LoopExitedType.None AndAlso .RepeatsDone + .RepeatsAdditional < .RepeatCount Then
                            _Loops(i).CurrentIteration += 1
                            ' The reader has already jumped back to the loop start, so adding the
                            ' loop length to the offset makes Position jump back with it.
                            _ClockOffset += (.End - .Start).Ticks
                            RaiseEvent LoopEnded(Me, New SmxLoopEndedEventArgs(_Loops(i).Reference, currentPosition, _Loops(i).RepeatsDone, .ExitedType))
                            Exit For
                        Else
                            ' An early exit keeps its ExitedType; only a loop that used up its
                            ' count becomes PlayedToEnd.
                            If .RepeatsDone = .RepeatCount Then
                                _Loops(i).ExitedType = Smx.LoopExitedType.PlayedToEnd
                            End If
                            LeaveLoop(i, .ExitedType)
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Removes every loop and clears the active index; queued buffers keep their loop tags.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub ClearLoops()
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        _Loops.Clear()
        _ActiveLoop = -1
        ___BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub

    ''' <summary>
    ''' Ends the active loop now or at its next end. Returns 1035 when no loop is active, 1040 when
    ''' the end is too close for an exit at the next end, otherwise 0.
    ''' </summary>
    Public Function ExitLoop(exitType As Smx.ExitLoopEnum) As Integer
        If _ActiveLoop = -1 Then
            Return 1035
        End If

        ' Holds off the player thread and CheckLoops while the loop state and queue change.
        _dumpingLoop = True

        Dim Hr As Integer = 0
        Dim currentPos As TimeSpan = Position

        For i As Integer = 0 To _Loops.Count - 1

            With _Loops(i)
                ' Acts on every enabled loop whose range holds the current position.
                If .IsEnabled AndAlso currentPos >= .Start AndAlso currentPos <= .End Then
                    ' SeekInternal resets every loop and then, because the target lies past End,
                    ' LeaveLoop marks this loop ExitedEarly again and raises LoopEnded.
                    If exitType = Smx.ExitLoopEnum.ExitNow Then
                        .ExitedType = Smx.LoopExitedType.ExitedEarly
                        Dim loopEnd As TimeSpan = .End + TimeSpan.FromMilliseconds(1)
                        SeekInternal(loopEnd, fromLoopEvent:=False, flushReader:=True)

                    ElseIf exitType = Smx.ExitLoopEnum.ExitAtNextEnd Then
                        ' Nothing is done when the last pass is already playing.
                        If .CurrentIteration = .RepeatCount Then
                            Exit For
                        End If

                        ' While RepeatsRead is 0 the reader has not yet jumped back, so marking
                        ' the loop exited is enough: the reader reads on past End and CheckLoops
                        ' leaves the loop there.
                        If .RepeatsRead = 0 Then
                            .ExitedType = Smx.LoopExitedType.ExitedEarly
                            .RepeatsAdditional = .RepeatCount
                            Exit For
                        Else
                            ' When the end is less than one client buffer away, there is no room
                            ' to drop the queued later passes.
                            If currentPos + Smx.AudioClientBufferSize >= .End Then
                                Hr = 1040
                                Exit For
                            End If
                            .ExitedType = Smx.LoopExitedType.ExitedEarly
                            ' Keeps only the queued buffers of the pass now playing and moves the
                            ' reader to continue after them.
                            DumpLoop(i, (.RepeatsDone + 1))
                            .RepeatsAdditional = .RepeatCount
                            .RepeatsRead = .RepeatCount
                        End If
                    End If
                End If
            End With
        Next
        _dumpingLoop = False

        Return Hr
    End Function

    ''' <summary>
    ''' Removes queued buffers of this loop that belong to a pass other than currentIteration, keeps
    ''' every other buffer, then moves the reader to the end of what is left.
    ''' </summary>
    Private Sub DumpLoop(loopIndex As Integer, currentIteration As UInt32)
        SyncLock _AudioBuffers
            For i As Integer = _AudioBuffers.Count - 1 To 0 Step -1
                Dim buffer As AudioBuffer = _AudioBuffers(i)
                ' Buffers before the loop carry loop index -1 and are kept, so the audio stays
                ' continuous up to the exit point.
                If buffer.LoopIndex = loopIndex AndAlso buffer.LoopIteration <> currentIteration Then
                    _QueuedDuration -= buffer.Duration
                    _AudioBuffers.RemoveAt(i)
                End If
            Next
        End SyncLock
        Dim lastBuffer As AudioBuffer = Nothing
        Dim newPosition As TimeSpan
        ' The reader resumes right after the last kept buffer; with an empty queue it resumes at
        ' the loop end.
        buffers_GetBack(lastBuffer)
        If lastBuffer IsNot Nothing Then
            newPosition = lastBuffer.Timestamp + lastBuffer.Duration
        Else
            newPosition = _Loops(loopIndex).End
        End If
        ' The reposition runs on a new thread that is joined, so it finishes before DumpLoop
        ' returns.
        Dim t As New Thread(
        Sub()
            SetSourceReaderPosition(newPosition)
        End Sub)
        t.Start()
        t.Join()
    End Sub

    ''' <summary>
    ''' Both are set when the source opens and cleared by CloseAudioSource.
    ''' </summary>
    Public ReadOnly Property CanSeek As Boolean
    Public ReadOnly Property CanPause As Boolean

    ''' <summary>
    ''' Zero means no limit. A positive value is also reported as Duration and ends playback once
    ''' Position reaches it; CloseAudioSource sets it back to zero, so it has to be set after
    ''' opening.
    ''' </summary>
    Public Property MaxDuration As TimeSpan

    ''' <summary>
    ''' Returns the levels of the stored peak nearest to Position, scaled to 0..1. Both levels stay
    ''' 0 unless Playing, and also when the peak lock is not free within 50 ms.
    ''' </summary>
    Public Sub GetSourceLevels(ByRef leftLevel As Single, ByRef rightLevel As Single)

        leftLevel = 0.0
        rightLevel = 0.0

        Dim currentPosition As TimeSpan

        If _state = Smx.PlayerStateEnum.Playing Then
            Dim lockTaken As Boolean
            Try
                Monitor.TryEnter(_Peaks, 50, lockTaken)
                If Not lockTaken Then
                    Return
                End If

                currentPosition = Position
                ' Peaks are ordered by distance from the current position, and the nearest one is
                ' used.
                Dim items = _Peaks.OrderBy(Function(p) Math.Abs(p.Timestamp.Ticks - currentPosition.Ticks))

                If items IsNot Nothing AndAlso items.Any Then
                    ' A peak of 16384 gives 16384 / 32767, about 0.5.
                    leftLevel = CDbl(items.ElementAt(0).PeakLeft / 32767)
                    rightLevel = CDbl(items.ElementAt(0).PeakRight / 32767)
                End If
            Catch ex As Exception
            Finally
                If lockTaken Then
                    Monitor.Exit(_Peaks)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads every metadata property of a stream on a new STA thread and stores the key/value pairs
    ''' through Metadata. Other source types, or a stream without a metadata provider, return a
    ''' completed task at once.
    ''' </summary>
    Public Function AcquireMetadataAsync() As Task
        If _sourceType <> SmxTypes.AudioSourceTypeEnum.AudioStream OrElse _MetadataProvider Is Nothing Then
            Return Task.CompletedTask
        End If

        ___BRDebug.EnterMethod(DebugMode.Maximum)
        Dim tcs As New TaskCompletionSource(Of Task)
        Dim t As New Thread(
            Sub()
                Dim pMetadata As IMFMetadata = Nothing
                Dim pValue As PropVariant = Nothing
                Dim pPtr As IntPtr
                Dim key As String
                Dim value As String
                Dim pwszValue As PropVariant

                Dim newMetadata As New List(Of Tuple(Of String, String))
                Try
                    _MetadataProvider.GetMFMetadata(_PresentationDescriptor, 0, 0, pMetadata)

                    pMetadata.GetAllPropertyNames(pValue)

                    ' The property names come back as a blob: its Length is taken as the count and
                    ' its Data as an array of string pointers.
                    pPtr = pValue.blobVal.Data
                    For i As Integer = 0 To pValue.blobVal.Length - 1
                        key = Marshal.PtrToStringUni(Marshal.ReadIntPtr(pPtr))
                        pMetadata.GetProperty(key, pwszValue)
                        value = Marshal.PtrToStringUni(pwszValue.pointerValue)

                        newMetadata.Add(New Tuple(Of String, String)(key, value))

                        ' Steps to the next name pointer, 4 or 8 bytes according to the process.
                        pPtr = pPtr + Marshal.SizeOf(GetType(IntPtr))

                        ' Each value is cleared after its string has been copied.
                        COM.NativeMethods.PropVariantClear(pwszValue)
                    Next
                    tcs.SetResult(Nothing)
                Catch ex As Exception
                    ___BRDebug.AppendException(DebugMode.Maximum, ex)
                    tcs.SetException(ex)
                Finally
                    COM.NativeMethods.PropVariantClear(pValue)
                    FinalReleaseComObject(pMetadata, "pMetadata")
                    ExitDebug()
                End Try
                ' Runs after Finally even when reading failed, so whatever was read, maybe
                ' nothing, becomes the metadata.
                Me.Metadata = newMetadata
            End Sub)
        t.SetApartmentState(ApartmentState.STA)

        t.Start()
        ExitDebug()
        Return tcs.Task
    End Function

    ''' <summary>
    ''' Adds one peak; when called from PostProcessBuffer the same thread already holds _Peaks, and
    ''' Monitor allows it to enter again.
    ''' </summary>
    Private Sub InsertPeak(timestamp As TimeSpan, left As Short, right As Short, loopIndex As Integer)
        Try
            Monitor.Enter(_Peaks)
            _Peaks.Add(New SmxTypes.SMX5Peak(timestamp, left, right, loopIndex))
        Catch ex As Exception
        Finally
            Monitor.Exit(_Peaks)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the loop active, restarts its counters at the first pass and raises LoopStarted; an
    ''' index out of range returns 1 and does nothing. RepeatsRead is not reset because the reader
    ''' keeps its own count.
    ''' </summary>
    Private Function EnterLoop(index As Integer) As Integer
        If index < 0 Or index > _Loops.Count - 1 Then
            Return 1
        End If

        Dim currentPosition As TimeSpan = Position

        _Loops(index).CurrentIteration = 1
        _Loops(index).ExitedType = Smx.LoopExitedType.None
        _Loops(index).HavePeaks = False
        _Loops(index).RepeatsAdditional = 0
        _Loops(index).RepeatsDone = 0

        _ActiveLoop = index

        RaiseEvent LoopStarted(Me, New SmxLoopStartedEventArgs(_Loops(index).Reference, currentPosition, _Loops(index).RepeatsDone))

        Return 0
    End Function

    ''' <summary>
    ''' Raises LoopEnded with the passes completed, then clears the active loop. A disabled loop or
    ''' an index out of range is ignored.
    ''' </summary>
    Private Sub LeaveLoop(index As Integer, exitType As Smx.LoopExitedType)
        If index < 0 Or index > _Loops.Count - 1 Then
            Exit Sub
        End If

        If Not _Loops(index).IsEnabled Then
            Exit Sub
        End If

        Dim currentPosition As TimeSpan = Position

        _Loops(index).CurrentIteration = 0
        _Loops(index).ExitedType = exitType
        _Loops(index).HavePeaks = False

        ' An early exit sets RepeatsAdditional to the full count, so CheckLoops never starts
        ' another pass of this loop.
        If exitType = Smx.LoopExitedType.ExitedEarly Then
            _Loops(index).RepeatsAdditional = _Loops(index).RepeatCount
        End If

        RaiseEvent LoopEnded(Me, New SmxLoopEndedEventArgs(_Loops(index).Reference, currentPosition, _Loops(index).RepeatsDone, exitType))

        ' Cleared only after the event, so handlers see the number of passes played.
        _Loops(index).RepeatsDone = 0

        _ActiveLoop = -1
    End Sub

    ''' <summary>
    ''' Disposes the active reader, shuts down and releases the source and resets every per-source
    ''' value, including MaxDuration.
    ''' </summary>
    Private Sub CloseAudioSource()
        EnterDebug()
        If _IsUsingOpusReader Then
            _OpusReader?.Dispose()
            _OpusReader = Nothing
        Else
            _SourceReaderWrapper?.Dispose()
        End If

        ' Only the capture device source is shut down explicitly.
        If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
            Try
                _MediaSource.Shutdown()
            Catch ex As Exception
            End Try
        End If

        ___BRDebug.Append("Releasing media source and resolver", DebugMode.Normal, DebugIndent.None)

        FinalReleaseComObject(_MediaSource, "_MediaSource")
        FinalReleaseComObject(_SourceResolver, "_SourceResolver")

        _smxChannels = SmxTypes.SmxChannelsEnum.Channels01x02
        _audioSource = String.Empty
        _sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile
        _startPosition.hVal = 0
        _duration = TimeSpan.Zero
        _MaxDuration = TimeSpan.Zero
        _peakFrame = 0
        _CanSeek = False
        _CanPause = False
        _UseSmx = False
        ' Left true so ReadBuffer reads nothing until another source opens.
        _IsEOF = True

        _sourceWaveFormat.cbSize = 0
        _sourceWaveFormat.nAvgBytesPerSec = 0
        _sourceWaveFormat.nBlockAlign = 0
        _sourceWaveFormat.nChannels = 0
        _sourceWaveFormat.nSamplesPerSec = 0
        _sourceWaveFormat.wBitsPerSample = 0
        _sourceWaveFormat.wFormatTag = 0
        ExitDebug()
    End Sub

    ''' <summary>
    ''' Runs StopInternal on a new thread and returns its task.
    ''' </summary>
    Public Function StopAsync() As Task
        Dim tcs As New TaskCompletionSource(Of Task)
        EnterDebug()
        SyncLock _commandLockObj
            Dim t As New Thread(
            Sub()
                Try
                    StopInternal()
                    tcs.SetResult(Nothing)
                Catch ex As Exception
                    tcs.SetException(ex)
                End Try
            End Sub)
            t.Start()
        End SyncLock
        ExitDebug()
        Return tcs.Task
    End Function

    ''' <summary>
    ''' Stops playback and rewinds to Opened. Closed and Opened players are left as they are. From
    ''' any other state, the played time is recorded, the device is stopped and reset, and Stopped
    ''' is raised.
    ''' </summary>
    Private Sub StopInternal()
        EnterDebug()

        Select Case _state
            Case Smx.PlayerStateEnum.Closed
                ___BRDebug.ExitMethod("Already closed")
            Case Smx.PlayerStateEnum.Opened
                ___BRDebug.ExitMethod("Already stopped")
            Case Else
                ' Taken before Reset sets the device clock back to zero.
                _playedDuration = Position
                If _AudioClient IsNot Nothing Then
                    _AudioClient.Stop()
                    _AudioClient.Reset()
                End If
                ' The next sample read sets the start position again.
                _setStartTime = True
                ' The reader only stops, so that the next Cue can play from the beginning.
                If Not _IsUsingOpusReader Then
                    _SourceReaderWrapper?.Stop()
                End If
                ' No more samples are read until a cue or seek clears the flag.
                _IsEOF = True
                ' Opened means PlayAsync will not act until CueAsync has run.
                _state = Smx.PlayerStateEnum.Opened
                RaiseEvent Stopped(Me, New SmxPlayerStoppedEventArgs(_playedDuration))
                ExitDebug()
        End Select
    End Sub

    ''' <summary>
    ''' Negative values become 0, which PostProcessBuffer treats like 1: no scaling.
    ''' </summary>
    Public Property VolumeScale As Single
        Get
            Return _VolumeScale
        End Get
        Set(value As Single)
            _VolumeScale = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter serialises both lists as "key:value" lines and raises MetadataChanged only when
    ''' the text differs and Smx.EnableMfStreamMetadata is on; an equal list is stored without an
    ''' event.
    ''' </summary>
    Public Property Metadata As List(Of Tuple(Of String, String))
        Get
            Return _metadata
        End Get
        Friend Set(value As List(Of Tuple(Of String, String)))
            ' An attempt to avoid sending too many MetadataChanged events...
            Dim existing As String = Nothing
            If _metadata IsNot Nothing Then
                existing = Join(_metadata.Select(Function(sp) sp.Item1 & ":" & sp.Item2).ToArray, Environment.NewLine)
            End If
            Dim changed As String = Nothing
            If value IsNot Nothing Then
                changed = Join(value.Select(Function(sp) sp.Item1 & ":" & sp.Item2).ToArray, Environment.NewLine)
            End If
            _metadata = value
            If Smx.EnableMfStreamMetadata AndAlso Not Equals(existing, changed) Then
                RaiseEvent MetadataChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public ReadOnly Property Source As String
        Get
            Return _audioSource
        End Get
    End Property

    Public ReadOnly Property SourceType As SmxTypes.AudioSourceTypeEnum
        Get
            Return _sourceType
        End Get
    End Property

    ''' <summary>
    ''' Turns one reader sample into queued output buffers. It checks the sample status and flags,
    ''' updates the start time, tracks loop passes, may cut the sample at a loop end, converts and
    ''' measures it in PostProcessBuffer, queues it whole or sliced, and may move the reader back to
    ''' a loop start.
    ''' </summary>
    Private Sub EnqueueSample(pSample As SmxSampleInfo)
        SyncLock _commandLockObj
            ___BRDebug.EnterMethod(DebugMode.Maximum)
            Dim mb As IMFMediaBuffer = Nothing
            Dim sampleDuration As TimeSpan
            Dim pcbSourceTime As Long
            Try
                If _state = Smx.PlayerStateEnum.Closed Then
                    ___BRDebug.Append("Player is closed.", DebugMode.Verbose, DebugIndent.None)
                    Return
                End If

                If pSample Is Nothing Then
                    ___BRDebug.Append("Sample is null.", DebugMode.Verbose, DebugIndent.None)
                    Return
                End If

                If _IsEOF Then
                    ___BRDebug.Append("Already EOF.", DebugMode.Verbose, DebugIndent.None)
                    Return
                End If

                ' A failed read ends the source with SourceError and the system message for the
                ' code.
                If pSample.HResult <> 0 Then
                    _IsEOF = True
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SourceError
                    _endReachedDescription = (New Win32Exception(pSample.HResult)).Message
                    ___BRDebug.Append($"Source Reader returned 0x{pSample.HResult.ToString("X8")}", DebugMode.Normal, DebugIndent.None)
                    Return
                End If

                ' Bit 1 of the flags marks a reader error and ends the source.
                If (pSample.StreamFlags And 1) = 1 Then
                    _IsEOF = True
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SourceError
                    _endReachedDescription = "MF_SOURCE_READERF_ERROR"
                    ___BRDebug.Append("Source Reader returned error in Stream Flags.", DebugMode.Normal, DebugIndent.None)
                    Return
                End If

                ' Only flags equal to exactly 256, a stream tick alone, are skipped; a tick
                ' combined with other flags goes on to the later tests.
                If pSample.StreamFlags = 256 Then
                    ___BRDebug.Append("Source Reader returned Stream Tick in Stream Flags.", DebugMode.Normal, DebugIndent.None)
                    Return
                End If

                ' Bit 2 marks end of source; the player thread reports EndOfSource once the queue
                ' drains.
                If (pSample.StreamFlags And 2) = 2 Then
                    _IsEOF = True
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.EndOfSource
                    ___BRDebug.Append("Source Reader reached end of source.", DebugMode.Normal, DebugIndent.None)
                    Return
                End If

                If pSample.MFSample Is Nothing Then
                    _IsEOF = True
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SourceError
                    _endReachedDescription = "Null buffer"
                    ___BRDebug.Append("Source Reader returned null sample.", DebugMode.Normal, DebugIndent.None)
                    Return
                End If

                ___BRDebug.Append2(DebugMode.Verbose, $"Sample: hrStatus:{pSample.HResult}, dwStreamFlags:{pSample.StreamFlags}, llTimestamp:{pSample.Timestamp.ToString}")

                ' After open or a seek, the timestamp of the first sample becomes the position at
                ' device clock zero.
                If _setStartTime Then
                    _startPosition = PropVariant.FromLong(pSample.Timestamp.Ticks)
                    _setStartTime = False
                End If

                ' While line input is paused, captured and queued audio is thrown away.
                If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                    If _state = Smx.PlayerStateEnum.Paused Then
                        _SourceReaderWrapper.ClearSamples()
                        buffers_Clear()
                    End If
                End If

                ' Line input timestamps are rebased to the first sample: with a first capture at
                ' 12.5 s, a sample at 12.6 s becomes 0.1 s, which starts at zero like the device
                ' clock that Position reports for line input.
                If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                    pSample.Timestamp -= TimeSpan.FromTicks(_startPosition.hVal)
                End If

                Dim durationTicks As Long = 0
                Dim cbBytes As Integer = 0
                Dim data() As Integer = Nothing
                Dim doStop As Boolean = False
                Dim loopRead As Integer = -1
                Dim loopIndex As Integer = -1
                Dim seekTo As TimeSpan = TimeSpan.FromSeconds(-1)

                Dim PcbSourceFrames As Integer = 0

                pSample.MFSample.GetSampleDuration(durationTicks)

                sampleDuration = TimeSpan.FromTicks(durationTicks)

                pSample.MFSample.GetSampleTime(pcbSourceTime)

                pSample.MFSample.ConvertToContiguousBuffer(mb)
                Dim SourceBufferPtr As IntPtr
                mb.Lock(SourceBufferPtr, Nothing, cbBytes)
                ' One Integer per source frame.
                Dim frames((cbBytes / _sourceWaveFormat.nBlockAlign) - 1) As Integer

                If ___BRDebug.DebugMode = DebugMode.Maximum Then
                    ___BRDebug.Append($"sample time: {pSample.Timestamp}, duration: {sampleDuration}, cbSourceData: {cbBytes}, source format nBlockAlign: {_sourceWaveFormat.nBlockAlign}", DebugMode.Normal, DebugIndent.None)
                End If

                ' The copy reads one Integer per frame, so it covers the whole buffer only when
                ' the source block is 4 bytes, such as 16-bit stereo.
                Marshal.Copy(SourceBufferPtr, frames, 0, cbBytes / _sourceWaveFormat.nBlockAlign)

                PcbSourceFrames = cbBytes / _sourceWaveFormat.nBlockAlign
                ' An empty buffer ends here; the Finally block still unlocks and releases the
                ' sample.
                If PcbSourceFrames <= 0 Then
                    Exit Sub
                End If

                ' Loop handling applies only to audio files, matching AddLoop.
                If _sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile Then
                    For i As Integer = 0 To _Loops.Count - 1
                        With _Loops(i)
                            If .IsEnabled Then
                                ' A sample overlapping a loop is tagged with that loop and the
                                ' pass it will play in.
                                If pSample.Timestamp < .End AndAlso pSample.Timestamp + sampleDuration >= .Start Then
                                    loopRead = .RepeatsRead + 1
                                    loopIndex = i
                                End If

                                ' A sample ending exactly on the loop end counts one pass read; if
                                ' passes remain and no exit was asked for, the reader jumps back
                                ' to the loop start.
                                If pSample.Timestamp + sampleDuration = .End Then
                                    _Loops(i).RepeatsRead = _Loops(i).RepeatsRead + 1
                                    If .RepeatsRead < .RepeatCount AndAlso .ExitedType = Smx.LoopExitedType.None Then
                                        seekTo = .Start
                                    End If

                                ElseIf pSample.Timestamp < .End AndAlso pSample.Timestamp + sampleDuration > .End Then
                                    _Loops(i).RepeatsRead = _Loops(i).RepeatsRead + 1
                                    If .RepeatsRead < .RepeatCount AndAlso .ExitedType = Smx.LoopExitedType.None Then
                                        doStop = True
                                        seekTo = .Start
                                    End If

                                    If loopIndex > -1 Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If

                Dim numFramesUntilLoopEnd As Long

                ' The cut happens only when both parts exceed 1 ms (10,000 ticks). A 40 ms sample
                ' at 9.98 s with a loop end at 10.00 s has 200,000 ticks before the end, so the
                ' first 20 ms, 882 frames at 44100 Hz, are kept.
                If doStop Then
                    numFramesUntilLoopEnd = _Loops(loopIndex).End.Ticks - pSample.Timestamp.Ticks
                    If numFramesUntilLoopEnd > 10000 AndAlso (numFramesUntilLoopEnd + 10000) <= sampleDuration.Ticks Then
                        Dim framesUntil As UInt64 = TicksToFrames(numFramesUntilLoopEnd, _sourceWaveFormat.nSamplesPerSec, _sourceWaveFormat.nBlockAlign)
                        cbBytes = framesUntil * _sourceWaveFormat.nBlockAlign
                        sampleDuration = TimeSpan.FromTicks(numFramesUntilLoopEnd)
                        PcbSourceFrames = CInt(framesUntil)
                    End If
                End If

                Dim numOfBytesForBuffer As UInt32 = PcbSourceFrames * _outputWaveFormat.Format.nBlockAlign

                ' Sized for the output: one Integer per frame for stereo, several per frame for
                ' multichannel output.
                data = CType(Array.CreateInstance(GetType(Integer), Convert.ToInt32(PcbSourceFrames * _outputIntsPerFrame)), Integer())

                PostProcessBuffer(frames, data, PcbSourceFrames, loopIndex, _outputIntsPerFrame, pSample.Timestamp.Ticks)

                ' Samples read while a seek is running are dropped.
                If _state <> Smx.PlayerStateEnum.Seeking Then
                    ' A sample starting past the end of a loop that is still repeating is not
                    ' queued.
                    If loopIndex <= -1 OrElse _Loops(loopIndex).ExitedType <> Smx.LoopExitedType.None OrElse pSample.Timestamp <= _Loops(loopIndex).End Then
                        ' Samples up to half the client buffer are queued whole; longer ones are
                        ' cut into slices of that size by SliceSample.
                        If sampleDuration <= TimeSpan.FromTicks(CLng(Smx.AudioClientBufferSize.Ticks / 2)) Then
                            buffers_InsertBack(New AudioBuffer(sampleDuration, pSample.Timestamp, loopRead, loopIndex, data))
                        Else
                            SliceSample(data, pSample.Timestamp, sampleDuration, loopRead, loopIndex)
                        End If
                    End If
                End If

                ' seekTo stays negative unless a loop end was read with passes remaining; then the
                ' reader moves to the loop start.
                If seekTo >= TimeSpan.Zero Then
                    SetSourceReaderPosition(seekTo)
                End If

                _IsEOF = False

            Catch ex As Exception
                ' Any exception while handling the sample ends the source with SourceError.
                _IsEOF = True
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SourceError
                _endReachedDescription = ex.Message

                ___BRDebug.AppendException2(ex)
            Finally
                mb?.Unlock()

                ' Old peaks are trimmed after every sample, whatever its outcome.
                RemovePeaks()

                Dim mfSample As IMFSample = pSample?.MFSample
                If mfSample IsNot Nothing Then
                    FinalReleaseComObject(mfSample, "sample")
                End If
                FinalReleaseComObject(mb, "pMediaBuffer")
                ___BRDebug.ExitMethod(DebugMode.Maximum)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Cuts converted output data into buffers of half the client buffer each and queues them with
    ''' consecutive timestamps; the last one may be shorter.
    ''' </summary>
    Private Sub SliceSample(frames() As Integer, timestamp As TimeSpan, sampleDuration As TimeSpan, loopIteration As Integer, loopIndex As Integer)
        ' numBytesPerBuffer counts Integers. With a 0.1 s client buffer at 48000 Hz, a slice holds
        ' 2400 frames: 2400 Integers for stereo, 9600 for 8-channel output.
        Dim numFramesPerBuffer As Integer = _sourceWaveFormat.nSamplesPerSec * (Smx.AudioClientBufferSize.TotalSeconds / 2)
        Dim numBytesPerBuffer As Integer = (numFramesPerBuffer * (_outputWaveFormat.Format.nBlockAlign / 4))

        Dim currentTimestamp As TimeSpan = timestamp
        For currentIndex As Integer = 0 To (frames.Length - 1) Step numBytesPerBuffer
            Dim buffer As New AudioBuffer
            buffer.Timestamp = currentTimestamp
            Dim maxValues As Integer = Math.Min(numBytesPerBuffer, (frames.Length - currentIndex))
            buffer.Data = CType(Array.CreateInstance(GetType(Integer), maxValues), Integer())
            Array.Copy(frames, currentIndex, buffer.Data, 0, maxValues)
            Dim numberOfFrames As Integer = CInt(((buffer.Data.Length * 4) / _outputWaveFormat.Format.nBlockAlign))
            ' Frames divided by the output rate gives seconds, times 10,000,000 gives ticks: 2400
            ' frames at 48000 Hz give 50 ms.
            buffer.Duration = TimeSpan.FromTicks(1 * (numberOfFrames / _outputWaveFormat.Format.nSamplesPerSec) * 10000000)
            buffer.LoopIteration = loopIteration
            buffer.LoopIndex = loopIndex
            buffers_InsertBack(buffer)
            currentTimestamp += buffer.Duration
        Next
    End Sub

    ''' <summary>
    ''' Copies each source frame into the output layout, applies VolumeScale and records left and
    ''' right peaks in _Peaks at the matching source time. The peak lock is held for the whole
    ''' buffer.
    ''' </summary>
    Private Sub PostProcessBuffer(ByRef pSrc() As Integer, ByRef pDest() As Integer, NumFrames As Integer, loopIndex As Integer,
                              outputIntsPerFrame As Integer, timestamp As Long)
        Dim lPeak As Short
        Dim rPeak As Short
        Dim s32Sample As New SmxTypes.Sample32(0)
        ' Ticks per source frame, kept fractional so peak times do not drift: about 226.76 at
        ' 44100 Hz.
        Dim frameDuration As Double = TimeSpan.TicksPerSecond / (_sourceWaveFormat.nSamplesPerSec)
        Try
            Monitor.Enter(_Peaks)

            For u As Integer = 1 To NumFrames
                s32Sample.Sample = pSrc(u - 1)

                ' Peaks are measured before VolumeScale, so the level meters show the source
                ' level.
                Dim testVal As Integer = Math.Abs(Convert.ToInt32(s32Sample.Left))
                If testVal > lPeak Then
                    lPeak = ClampShort(testVal)
                End If

                testVal = Math.Abs(Convert.ToInt32(s32Sample.Right))
                If testVal > rPeak Then
                    rPeak = ClampShort(testVal)
                End If

                If _VolumeScale > 0 AndAlso Not _VolumeScale.Equals(1) Then
                    s32Sample.Left = ClampShort(CInt(s32Sample.Left * _VolumeScale))
                    s32Sample.Right = ClampShort(CInt(s32Sample.Right * _VolumeScale))
                End If

                ' In multichannel output, frame u goes to slot (u - 1) * Integers per frame + pair
                ' index: with 4 Integers per frame and pair 2, frame 1 lands at index 2, which is
                ' channels 4 and 5; the other slots stay zero.
                If _UseSmx Then
                    pDest((u - 1) * outputIntsPerFrame + _smxChannels) = s32Sample.Sample
                Else
                    pDest(u - 1) = s32Sample.Sample
                End If

                ' Files and streams store a peak every _peakFrame frames, timed at the end of that
                ' block; a 4410-frame sample at 44100 Hz gives peaks 50 ms and 100 ms after its
                ' timestamp, and any remainder frames after the last full block get no peak.
                If _sourceType <> SmxTypes.AudioSourceTypeEnum.LineIn AndAlso NumFrames >= _peakFrame AndAlso u Mod _peakFrame = 0 Then
                    Dim sampleTime As TimeSpan = TimeSpan.FromTicks(timestamp + (u * frameDuration))
                    InsertPeak(sampleTime, lPeak, rPeak, loopIndex)
                    lPeak = 0
                    rPeak = 0
                End If
            Next

            ' Line input stores one peak per sample, placed at its midpoint and covering the whole
            ' sample.
            If _sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                Dim sampleTime As TimeSpan = TimeSpan.FromTicks(timestamp + ((NumFrames / 2) * frameDuration))
                InsertPeak(sampleTime, lPeak, rPeak, loopIndex)
            ElseIf NumFrames < _peakFrame Then
                Dim sampleTime As TimeSpan = TimeSpan.FromTicks(timestamp + (NumFrames * frameDuration))
                InsertPeak(sampleTime, lPeak, rPeak, loopIndex)
            End If
        Catch ex As Exception
        Finally
            Monitor.Exit(_Peaks)
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub EnterDebug()
        ___BRDebug.EnterMethod($"({_playerNumber})")
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub ExitDebug()
        ___BRDebug.ExitMethod($"({_playerNumber})")
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub AppendDebug(str As String, mode As DebugMode)
        ___BRDebug.Append2(mode, $"({_playerNumber})" & str)
    End Sub

    ''' <summary>
    ''' The buffers_ helpers change the queue and _QueuedDuration together under the queue lock.
    ''' </summary>
    Private Sub buffers_Clear()
        SyncLock _AudioBuffers
            _AudioBuffers.Clear()
            _QueuedDuration = TimeSpan.Zero
        End SyncLock
    End Sub

    Private Function buffers_GetCount() As Integer
        Dim count As Integer
        SyncLock _AudioBuffers
            count = _AudioBuffers.Count
        End SyncLock
        Return count
    End Function

    Private Sub buffers_InsertBack(buffer As AudioBuffer)
        SyncLock _AudioBuffers
            If buffer IsNot Nothing Then
                _AudioBuffers.Add(buffer)
                _QueuedDuration += buffer.Duration
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Leaves the argument unchanged when the queue is empty, so callers start with Nothing.
    ''' </summary>
    Private Sub buffers_GetFront(ByRef buffer As AudioBuffer)
        SyncLock _AudioBuffers
            If _AudioBuffers.Count > 0 Then
                buffer = _AudioBuffers(0)
            End If
        End SyncLock
    End Sub

    Private Sub buffers_GetBack(ByRef buffer As AudioBuffer)
        SyncLock _AudioBuffers
            If _AudioBuffers.Count > 0 Then
                buffer = _AudioBuffers.Last
            End If
        End SyncLock
    End Sub

    Private Sub buffers_RemoveFront()
        SyncLock _AudioBuffers
            If _AudioBuffers.Count > 0 Then
                Dim buffer As AudioBuffer = _AudioBuffers(0)
                _QueuedDuration -= buffer.Duration
                _AudioBuffers.RemoveAt(0)
            End If
        End SyncLock
    End Sub

#Region "IMFAsyncCallback"
    ''' <summary>
    ''' Fills both outputs with zero and returns a fixed failure code; nothing else is done here.
    ''' </summary>
    Private Function GetParameters(ByRef pdwFlags As UIntPtr, ByRef pdwQueue As UIntPtr) As Integer Implements IMFAsyncCallback.GetParameters
        pdwFlags = UIntPtr.Zero
        pdwQueue = UIntPtr.Zero
        Return &H80004001
    End Function

    ''' <summary>
    ''' Completion callback of BeginCreateObjectFromURL, run on a Media Foundation thread. On
    ''' success it stores the media source and releases the open wait; on failure it only logs, so
    ''' the wait runs into its timeout.
    ''' </summary>
    Private Sub Invoke(pAsyncResult As IMFAsyncResult) Implements IMFAsyncCallback.Invoke
        Dim ObjectType As Integer
        If pAsyncResult IsNot Nothing Then
            EnterDebug()
            Try
                Marshal.ThrowExceptionForHR(pAsyncResult.GetStatus())

                Dim pSource As Object = Nothing

                If _SourceResolver IsNot Nothing Then
                    Marshal.ThrowExceptionForHR(_SourceResolver.EndCreateObjectFromURL(pAsyncResult, ObjectType, pSource))

                    ' Object type 0 is taken as a media source; any other type leaves the wait
                    ' unsignalled.
                    If ObjectType = 0 Then
                        _MediaSource = DirectCast(pSource, IMFMediaSource)

                        _OpenSourceWaitEvent.Set()
                    End If

                End If

            Catch ex As Exception
                ___BRDebug.Append($"ERROR: IMFAsyncCallback::Invoke: Failed to acquire Media Source: {ex.Message}", DebugMode.Normal, DebugIndent.None)
            Finally

                ' The result object is released whether the resolve succeeded or failed.
                FinalReleaseComObject(pAsyncResult, "pAsyncResult")

            End Try

            ExitDebug()
        End If
    End Sub

#End Region
#Region "IMMNotificationClient"

    ''' <summary>
    ''' When the output device is disabled, absent or unplugged, reading stops and RenderDeviceError
    ''' is set, which the player thread reports as the end on its next pass while playing. Device
    ''' IDs are compared without regard to case.
    ''' </summary>
    Private Sub OnDeviceStateChanged(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String, newState As DeviceState) Implements IMMNotificationClient.OnDeviceStateChanged
        If String.Compare(deviceId, _outputDevice.ID, True) = 0 Then
            Select Case newState
                Case DeviceState.DEVICE_STATE_DISABLED, DeviceState.DEVICE_STATE_NOTPRESENT, DeviceState.DEVICE_STATE_UNPLUGGED
                    _IsEOF = True
                    _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.RenderDeviceError
                    ___BRDebug.Append($"ERROR: The audio rendering device's state changed to {newState.ToString}", DebugMode.Normal, DebugIndent.None)
            End Select
        End If
    End Sub

    Private Sub OnDeviceAdded(<MarshalAs(UnmanagedType.LPWStr)> pwstrDeviceId As String) Implements IMMNotificationClient.OnDeviceAdded
    End Sub

    ''' <summary>
    ''' Removal of the output device stops reading and sets DeviceRemoved, which the player thread
    ''' reports as the end on its next pass while playing.
    ''' </summary>
    Private Sub OnDeviceRemoved(<MarshalAs(UnmanagedType.LPWStr)> deviceId As String) Implements IMMNotificationClient.OnDeviceRemoved
        If String.Compare(deviceId, _outputDevice.ID, True) = 0 Then
            _IsEOF = True
            _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.DeviceRemoved
            ___BRDebug.Append("ERROR: The audio rendering device was removed", DebugMode.Normal, DebugIndent.None)
        End If
    End Sub

    Private Sub _OnDefaultDeviceChanged(<[In]()> flow As DataFlow, <[In]()> role As Role, <MarshalAs(UnmanagedType.LPWStr)> defaultDeviceId As String) Implements IMMNotificationClient.OnDefaultDeviceChanged
    End Sub

    Private Sub OnPropertyValueChanged(<MarshalAs(UnmanagedType.LPWStr)> pwstrDeviceId As String, key As PropertyKey) Implements IMMNotificationClient.OnPropertyValueChanged
    End Sub

#End Region
#Region "IAudioSessionEvents"

    Private Sub OnDisplayNameChanged(<[In](), MarshalAs(UnmanagedType.LPWStr)> displayName As String, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnDisplayNameChanged
    End Sub

    Private Sub OnIconPathChanged(<[In](), MarshalAs(UnmanagedType.LPWStr)> iconPath As String, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnIconPathChanged
    End Sub

    Private Sub OnSimpleVolumeChanged(<[In]()> volume As Single, <[In](), MarshalAs(UnmanagedType.Bool)> isMuted As Boolean, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnSimpleVolumeChanged
    End Sub

    Private Sub OnChannelVolumeChanged(<[In]()> channelCount As UInt32, <[In]()> newVolumes As IntPtr, <[In](), MarshalAs(UnmanagedType.U4)> channelIndex As UInt32, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnChannelVolumeChanged
    End Sub

    Private Sub OnGroupingParamChanged(<[In](), MarshalAs(UnmanagedType.Struct)> ByRef groupingId As Guid, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef eventContext As Guid) Implements IAudioSessionEvents.OnGroupingParamChanged
    End Sub

    Private Sub OnStateChanged(state As AudioSessionState) Implements IAudioSessionEvents.OnStateChanged
        Select Case state
            Case AudioSessionState.AudioSessionStateActive, AudioSessionState.AudioSessionStateExpired, AudioSessionState.AudioSessionStateInactive
        End Select
    End Sub

    ''' <summary>
    ''' Maps the disconnect reason to a matching end reason and stops reading; the player thread
    ''' reports it once the queue and device are empty.
    ''' </summary>
    Private Sub OnSessionDisconnected(disconnectReason As AudioSessionDisconnectReason) Implements IAudioSessionEvents.OnSessionDisconnected
        Select Case disconnectReason
            Case AudioSessionDisconnectReason.DeviceRemoval
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionDeviceRemoval
            Case AudioSessionDisconnectReason.ExclusiveModeOverride
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionExclusiveModeOverride
            Case AudioSessionDisconnectReason.FormatChanged
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionFormatChanged
            Case AudioSessionDisconnectReason.ServerShutdown
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionServerShutdown
            Case AudioSessionDisconnectReason.SessionDisconnected
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionSessionDisconnected
            Case AudioSessionDisconnectReason.SessionLogoff
                _endReachedReason = SmxTypes.AudioEndReachedReasonEnum.SessionSessionLogoff
        End Select
        ' The description is the name of the reason; for a reason not listed above, the previous
        ' reason is kept.
        _endReachedDescription = _endReachedReason.ToString
        _IsEOF = True
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose, so later calls release nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' A player that is not closed is closed first with its current end reason, joining
                ' the player thread.
                If _state <> Smx.PlayerStateEnum.Closed Then
                    CloseInternal(_endReachedReason, True)
                End If

                _OpenSourceWaitEvent.Dispose()

                FinalReleaseComObject(_AudioClient, "_AudioClient")
                FinalReleaseComObject(_AudioRenderClient, "_AudioRenderClient")
                FinalReleaseComObject(_AudioClock, "_AudioClock")
                FinalReleaseComObject(_SourceResolver, "_SourceResolver")
                FinalReleaseComObject(_MediaSource, "_MediaSource")
                FinalReleaseComObject(_AudioSessionControl, "_AudioSessionControl")
                FinalReleaseComObject(_MetadataProvider, "_MetadataProvider")
                FinalReleaseComObject(_PresentationDescriptor, "_PresentationDescriptor")
                FinalReleaseComObject(_MediaSource, "_MediaSource")
                FinalReleaseComObject(_AudioStreamVolume, "_AudioStreamVolume")
                ' Asks the runtime to release unused COM wrappers of the current context once all
                ' references have been dropped.
                Marshal.CleanupUnusedObjectsInCurrentContext()

            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

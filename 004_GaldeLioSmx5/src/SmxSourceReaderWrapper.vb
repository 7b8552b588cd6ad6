' Wraps a Media Foundation source reader that converts the first audio stream of a media source to
' 16-bit stereo PCM and queues the samples. OpenSource builds the reader, negotiates the format,
' records duration, seek and pause abilities, and starts a background read thread. That thread
' reads while ReadingEnabled is set and the queued duration stays under MaxQueueDuration, and it
' performs seeks and flushes requested through shared fields. A mutex around each ReadSample call
' lets DoFlush wait out a read in progress. Callers run OpenSource, then Start, then GetSample,
' and finally Dispose.
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation
Imports System.Runtime.InteropServices
Imports System.Threading


Friend Class SmxSourceReaderWrapper
    Implements IDisposable

    ''' <summary>
    ''' Set by the read thread when ReadSample returns 1, which ends the read loop; OpenSource
    ''' resets it.
    ''' </summary>
    Public Property Errored As Boolean


    ''' <summary>
    ''' Seek and pause abilities come from the source characteristics in OpenSource and stay False
    ''' if that query fails.
    ''' </summary>
    Private _CanSeek As Boolean
    Public ReadOnly Property CanSeek As Boolean
        Get
            Return _CanSeek
        End Get
    End Property


    Private _CanPause As Boolean
    Public ReadOnly Property CanPause As Boolean
        Get
            Return _CanPause
        End Get
    End Property


    ''' <summary>
    ''' Read back from the negotiated reader type; wFormatTag and cbSize are left at zero.
    ''' </summary>
    Private _WaveFormat As SmxTypes.WAVEFORMATEX
    Public ReadOnly Property WaveFormat As SmxTypes.WAVEFORMATEX
        Get
            Return _WaveFormat
        End Get
    End Property


    Private _Duration As TimeSpan
    Public ReadOnly Property Duration As TimeSpan
        Get
            Return _Duration
        End Get
    End Property


    Private _sourceReaderInterface As IMFSourceReader
    Private _samples As New SmxSampleCollection
    Private _readThread As Threading.Thread
    ''' <summary>
    ''' True while the read thread holds the mutex for ReadSample, so its cleanup knows whether to
    ''' release it.
    ''' </summary>
    Private _awaitingSample As Boolean
    Private _readSampleMutex As New Threading.Mutex(False)
    ''' <summary>
    ''' Pending seek target; a negative value means none is pending.
    ''' </summary>
    Private _seekTo As TimeSpan
    ''' <summary>
    ''' Flush request consumed by the read thread; while it is set, newly read samples are not
    ''' queued.
    ''' </summary>
    Private _doFlush As Boolean

    Friend ReadingEnabled As Boolean


    Public Property MaxQueueDuration As TimeSpan = Smx.MaxQueueDuration

    Private _isFinalising As Boolean


    Public Function OpenSource(mediaSource As IMFMediaSource, sourceType As SmxTypes.AudioSourceTypeEnum, ByRef attributes As IMFAttributes) As Integer
        ' Special stream indexes of the source reader, one for the first audio stream and one for
        ' all streams.
        Const MF_SOURCE_READER_FIRST_AUDIO_STREAM As UInteger = UInteger.MaxValue - 2,
            MF_SOURCE_READER_ALL_STREAMS As UInteger = UInteger.MaxValue - 1

        Dim idx As UInteger, samplesPerSec As UInt32
        Dim hr As Integer = 1
        Dim outputMediaType As IMFMediaType = Nothing
        Dim mediaType As IMFMediaType = Nothing

        Try : Threading.Thread.CurrentThread.DisableComObjectEagerCleanup() : Catch ex As PlatformNotSupportedException : End Try

        Try

            hr = NativeMethods.MFCreateSourceReaderFromMediaSource(mediaSource, attributes, _sourceReaderInterface)
            Marshal.ThrowExceptionForHR(hr)

            ' Deselecting all streams first leaves only the first audio stream to be delivered by
            ' ReadSample.
            _sourceReaderInterface.SetStreamSelection(MF_SOURCE_READER_ALL_STREAMS, False)
            _sourceReaderInterface.SetStreamSelection(MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)

            ' Obtain the stream's default full format
            _sourceReaderInterface.GetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, mediaType)
            ' Obtain fields to duplicate

            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, samplesPerSec)
            ' Set attributes
            hr = NativeMethods.MFCreateMediaType(outputMediaType)

            ' The reader is asked to convert to uncompressed PCM with 2 channels of 16 bits.
            outputMediaType.SetGUID(Guids.Attributes.MF_MT_MAJOR_TYPE, Guids.MediaTypes.MFMediaType_Audio)
            outputMediaType.SetGUID(Guids.Attributes.MF_MT_SUBTYPE, Guids.AudioFormats.MFAudioFormat_PCM)
            outputMediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, 2) ' 2 channels
            outputMediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, 16) ' 16 bits
            ' Generally, PCM uncompressed audio data has these (default) attributes: 44.1 kHz sampling frequency, 16-bit audio sample, stereo (2-channel audio)
            If sourceType = SmxTypes.AudioSourceTypeEnum.LineIn Then
                ' For line-in the native rate is kept and the block and byte rates match it: 4
                ' bytes per frame (2 channels x 2 bytes), so 44100 Hz gives 176400 bytes per
                ' second.
                outputMediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, samplesPerSec)
                outputMediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, 4)
                outputMediaType.SetUINT32(Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, samplesPerSec * 4)
            End If
            ' 176400      ' Specifies the number of bytes per second.
            ' 16-bit audio     ' Each sample of data has 16 bits (2 bytes).
            ' 2 audio channels    ' Each sample of data has 2 channels. This means that each sample is 4 bytes, not 2 4 bytes per sampling unit.

            ' Now set the output media type   
            _sourceReaderInterface.SetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, IntPtr.Zero, outputMediaType)
            ' Now get the full current type
            _sourceReaderInterface.GetCurrentMediaType(MF_SOURCE_READER_FIRST_AUDIO_STREAM, mediaType)

            ' Now get the presentation and characteristics to get the last properties that need to be retrieved
            Dim value As PropVariant
            _CanSeek = False
            _CanPause = False
            _Duration = TimeSpan.Zero
            ' Stream index UInteger.MaxValue addresses the media source itself rather than one
            ' stream.
            _sourceReaderInterface.GetPresentationAttribute(UInteger.MaxValue, Guids.Attributes.MF_PD_DURATION, value)
            If sourceType = SmxTypes.AudioSourceTypeEnum.AudioFile Then
                ' The duration is in 100-nanosecond units, the same unit as a TimeSpan tick.
                _Duration = TimeSpan.FromTicks(value.uhVal)
            End If

            ' Now get the current format
            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_NUM_CHANNELS, idx)
            _WaveFormat.nChannels = CUShort(idx)
            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_SAMPLES_PER_SECOND, idx)
            _WaveFormat.nSamplesPerSec = idx
            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_BLOCK_ALIGNMENT, idx)
            _WaveFormat.nBlockAlign = CUShort(idx)
            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, idx)
            _WaveFormat.nAvgBytesPerSec = idx
            mediaType.GetUINT32(Guids.Attributes.MF_MT_AUDIO_BITS_PER_SAMPLE, idx)
            _WaveFormat.wBitsPerSample = CUShort(idx)

            ' Success: 
            ' determine the interface settings

            hr = _sourceReaderInterface.GetPresentationAttribute(UInteger.MaxValue, Guids.Attributes.MF_SOURCE_READER_MEDIASOURCE_CHARACTERISTICS, value)

            ' Abilities are read only when this query succeeds; its result is also what OpenSource
            ' returns.
            If hr = 0 Then
                _CanSeek = (value.ulVal And MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_SEEK) = MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_SEEK
                _CanPause = (value.ulVal And MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_PAUSE) = MFMediaSourceCharacteristics.MFMEDIASOURCE_CAN_PAUSE
            End If

            Errored = False
            _seekTo = TimeSpan.FromSeconds(-1)

            ' As a background thread it does not keep the process alive; it runs until Dispose or
            ' an error.
            _readThread = New Thread(Sub() ReadThread())
            _readThread.IsBackground = True
            _readThread.Start()

        Catch e As Exception
            Throw

        Finally
            FinalReleaseComObject(outputMediaType, "outputMediaType")
            FinalReleaseComObject(mediaType, "mediaType")
        End Try

        Return hr
    End Function


    Public Sub Start()
        ReadingEnabled = True
    End Sub


    ''' <summary>
    ''' A ReadSample already in progress finishes; its sample is then released rather than queued.
    ''' </summary>
    Public Sub [Stop]()
        ReadingEnabled = False
    End Sub


    ''' <summary>
    ''' Returns the oldest queued sample, or Nothing when the queue is empty; once a sample is
    ''' removed, the queue no longer releases its COM sample.
    ''' </summary>
    Friend Function GetSample() As SmxSampleInfo
        Return _samples.GetNext
    End Function


    ''' <summary>
    ''' Each pass handles a pending seek, then at most one read, then any pending flush, then a 1 ms
    ''' pause.
    ''' </summary>
    Private Sub ReadThread()
        Const MF_SOURCE_READER_FIRST_AUDIO_STREAM As UInteger = UInteger.MaxValue - 2
        Dim readerEvent As New ManualResetEvent(False)
        Dim sample As IMFSample = Nothing

        Try : Thread.CurrentThread.DisableComObjectEagerCleanup() : Catch ex As PlatformNotSupportedException : End Try

        Try
            Dim streamIndex As UInteger
            Dim flags As MF_SOURCE_READER_FLAG
            Dim presTime, duration As Long
            Dim hr As Integer = 1

            Do Until _isFinalising Or Errored
                If _seekTo >= TimeSpan.Zero Then
                    SeekInternal()
                End If

                ' Throttle: with a 2 s limit and 2.1 s queued, no read happens until GetSample
                ' drains the queue below 2 s.
                If ReadingEnabled AndAlso _samples.TotalDuration < MaxQueueDuration Then
                    ' Holding the mutex only across ReadSample lets DoFlush on another thread wait
                    ' for the read to return.
                    _readSampleMutex.WaitOne()
                    _awaitingSample = True

                    ' presTime and the sample duration come in 100-nanosecond units, matching
                    ' TimeSpan ticks.
                    hr = _sourceReaderInterface.ReadSample(MF_SOURCE_READER_FIRST_AUDIO_STREAM, 0, streamIndex, flags, presTime, sample)
                    _readSampleMutex.ReleaseMutex()
                    _awaitingSample = False

                    If hr = 1 Then
                        Errored = True
                    Else
                        Errored = False

                        ' Checked again because Stop or DoFlush may have cleared it during the
                        ' blocking read.
                        If ReadingEnabled Then

                            If sample IsNot Nothing Then
                                sample.GetSampleDuration(duration)
                            End If

                            ' A pending flush would discard the sample anyway, so it is not
                            ' queued.
                            If Not _doFlush Then
                                Dim sampleInfo As New SmxSampleInfo(hr, CInt(flags), sample, TimeSpan.FromTicks(presTime), TimeSpan.FromTicks(duration))
                                _samples.Add(sampleInfo)
                            End If

                        Else
                            FinalReleaseComObject(sample, "pSample")
                        End If
                    End If

                End If
                If _doFlush Then
                    DoFlush()
                End If
                If Not _isFinalising AndAlso Not Errored Then
                    ' The event is never signalled, so this is a 1 ms pause that stops the loop
                    ' from spinning.
                    readerEvent.WaitOne(1)
                End If
            Loop

        Catch abex As ThreadAbortException
            ' nothing here

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)

        Finally
            readerEvent?.Dispose()
            ' The mutex is released only if this thread still holds it from ReadSample.
            If _awaitingSample AndAlso Not _readSampleMutex.SafeWaitHandle.IsClosed Then
                _readSampleMutex?.ReleaseMutex()
            End If
            _awaitingSample = False
        End Try

    End Sub


    ''' <summary>
    ''' Only requests the flush; the read thread performs it on its next pass.
    ''' </summary>
    Public Sub Flush()
        _doFlush = True
    End Sub


    ''' <summary>
    ''' Leaves ReadingEnabled False, so Start must be called again to resume reading after a flush
    ''' or seek.
    ''' </summary>
    Public Sub DoFlush()
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        ReadingEnabled = False
        ' Waiting here keeps the reader from being flushed during a ReadSample call on the read
        ' thread.
        _readSampleMutex.WaitOne()
        Try
            ' wipe out all existing samples
            _sourceReaderInterface.Flush(UInteger.MaxValue - 2UI)
        Catch ex As Exception
            ' A failed reader flush is only logged; the queue is still cleared.
            Dim msg = $"Failed to flush source reader wrapper: {ex.Message}"
            ___BRDebug.Append(msg, DebugMode.Maximum, DebugIndent.None)
        End Try
        ClearSamples()
        _readSampleMutex?.ReleaseMutex()
        ' Cleared last so the read thread keeps discarding samples until the flush is complete.
        _doFlush = False
        ___BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub


    Private Sub SeekInternal()
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        Dim nativeVariant As IntPtr = IntPtr.Zero

        Try

            ' The target goes in as 100-nanosecond units; a 5 s target becomes 50,000,000.
            Dim propVar = PropVariant.FromLong(_seekTo.Ticks)
            nativeVariant = Marshal.AllocHGlobal(Marshal.SizeOf(propVar))
            Marshal.StructureToPtr(propVar, nativeVariant, False)

            ' Move the final pipeline component to the specific start position
            _sourceReaderInterface.SetCurrentPosition(Guid.Empty, nativeVariant)
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        Finally
            ' Cleared even on failure, so a failed seek is not retried on every pass.
            _seekTo = TimeSpan.FromSeconds(-1)
            Marshal.FreeHGlobal(nativeVariant)
            ___BRDebug.ExitMethod(DebugMode.Maximum)
        End Try
    End Sub


    ''' <summary>
    ''' Flushes at once on the caller's thread; the read thread seeks on its next pass, and reading
    ''' stays off until Start.
    ''' </summary>
    Public Sub SetPosition(ByRef position As TimeSpan)
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        _seekTo = position
        DoFlush()
        ___BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub


    Public Sub ClearSamples()
        _samples?.Clear()
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Ends the read thread before the mutex, the queue and the reader go.
                _isFinalising = True
                ' Join can wait as long as a ReadSample call that is still in progress.
                _readThread?.Join()
                _readSampleMutex?.Dispose()
                _samples?.Dispose()
                FinalReleaseComObject(_sourceReaderInterface, NameOf(_sourceReaderInterface))

            End If
            Finalize()

        End If
        disposedValue = True
    End Sub

    ' This code correctly implements the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class

Imports GaldeLio.Common
Imports GaldeLio.OpusAudio
Imports GaldeLio.OpusAudio.OpusApi
Imports System.Runtime.InteropServices

Friend Class SmxOpusReader
    Implements IDisposable

    ''' <summary>
    ''' Native handle created with each instance and freed only by Dispose.
    ''' </summary>
    Private _OpusApi As Integer = OpusApi.CreateApi()

    Private _header As OpusApiHeader
    Private _sampleCount As Long

    Private _channels As SmxDeviceInfo.ChannelsEnum

    '
    ' IMFMediaSource
    '   Source Opus Media.
    '
    Private _duration As TimeSpan

    '
    ' IMFSample
    '   IMFMediaBuffer
    '   _currentTime is beginning time of a media block.
    '
    Private _currentTime As TimeSpan

    Private _waveFormat As SmxTypes.WAVEFORMATEX

    Public ReadOnly Property WaveFormat As SmxTypes.WAVEFORMATEX
        Get
            Return _waveFormat
        End Get
    End Property

    Public ReadOnly Property Duration As TimeSpan
        Get
            Return _duration
        End Get
    End Property

    Private Sub OnFileOpened()
        EnterMethod()

        Try
            GetHeader(_OpusApi, _header)

            GetSampleCount(_OpusApi, _sampleCount) ' Total number of samples.

            ' Samples per channel at 48 kHz, so 480000 samples give 10 s. With a count of 0 the
            ' duration is zero.
            _duration = TimeSpan.FromSeconds(_sampleCount / 48000) ' seconds.

            ' The output format is always 48 kHz 16-bit stereo, whatever the source. Mono is
            ' widened in GetSample.
            _waveFormat.nChannels = 2 'Stereo
            _waveFormat.nSamplesPerSec = 48000
            ' 2 channels x 2 bytes = 4 bytes per frame; 48000 x 4 = 192000 bytes per second.
            _waveFormat.nBlockAlign = 4
            _waveFormat.nAvgBytesPerSec = 192000
            _waveFormat.wBitsPerSample = 16

        Catch ex As Exception
            ' Logged and not rethrown, so the open still counts as successful and the format
            ' fields keep whatever was set before the exception.
            AppendException2(ex)
        Finally
            ExitMethod()
        End Try
    End Sub

    Public Function Seek(ByVal varPosition As TimeSpan) As OpusErrorCodeEnum
        EnterMethod()

        ' Returned unchanged if SeekFile throws, since the exception is swallowed.
        Dim hr As OpusErrorCodeEnum = OpusErrorCodeEnum.LinearSearchFailed

        Try
            ' Position in samples per channel: 1.5 s gives 72000.
            hr = SeekFile(_OpusApi, varPosition.TotalSeconds * 48000)
            If hr = OpusErrorCodeEnum.NoError Then
                ' Time stamps move only on a successful seek; on failure they carry on from the
                ' old position.
                _currentTime = TimeSpan.FromSeconds(varPosition.TotalSeconds)
            Else
                Append2(DebugMode.Normal, $"Seek failed, error code {hr}")
            End If
        Catch ex As Exception
        Finally
            ExitMethod()
        End Try

        Return hr
    End Function

    Public Function GetSample() As SmxSampleInfo
        EnterMethod(DebugMode.Maximum)

        Dim hr As Integer
        Dim trackFlags As SmxSample.TrackFlags
        Dim sampleTime As TimeSpan
        Dim sampleDuration As TimeSpan
        Dim sample As MediaFoundation.IMFSample = Nothing
        Dim mediaBuffer As MediaFoundation.IMFMediaBuffer = Nothing

        Dim pcmBlock As SmxSampleInfo = Nothing

        Try
            Const BlockSizePerRead As Integer = 5000 'number of (Left+Right)PcmSamples / ReadFile.

            Dim read As Integer = -1
            Dim pcmBlockSize As Integer
            Dim pcm(BlockSizePerRead - 1) As Short
            Dim lPcm As New List(Of Short)
            Dim blockDuration As TimeSpan

            ' Keep reading until 9600 shorts (19200 bytes = 4800 stereo frames = 100 ms) are
            ' collected.
            Do
                ' Clear the buffer so no data from the previous read is left in it.
                Array.Clear(pcm, 0, pcm.Length)

                ' Reads the least samples to prevent sound from cutting in the speaker.
                ' If samplesRead < myFixedBlockSizePerRead, which means read to end of file.
                read = ReadFile(_OpusApi, pcm, pcm.Length, pcmBlockSize)

                ' GoTo leaves the Try, so the Finally still builds pcmBlock with this hr and flag
                ' and no sample.
                If read < 0 Then
                    '
                    ' Not enough data in the buffer.
                    ' count = -114 (OpusErrorCodeEnum.NotEnoughData)
                    '
                    hr = read
                    trackFlags = SmxSample.TrackFlags.TrackDeleted
                    GoTo Done
                End If

                If read = 0 AndAlso lPcm.Count = 0 Then
                    '
                    ' End of file.
                    '
                    hr = read
                    trackFlags = SmxSample.TrackFlags.EndOfMediaSource
                    GoTo Done
                End If

                ' What was read before the end of the file goes out as a last, shorter sample.
                If read = 0 Then Exit Do

                ' Convert 'pcm Opus 48K SAMPLE_RATE to "MONO or Stereo" '200Samples(Left+Right)' 5ms
                For i = 0 To (read * pcmBlockSize) - 1
                    ' read is samples per channel and pcmBlockSize the channel count. 960 stereo
                    ' samples add 1920 shorts.
                    lPcm.Add(pcm(i))
                    If (pcmBlockSize = 1) Then
                        ' MONO SOURCE.
                        ' Add Extra Right channel.
                        lPcm.Add(pcm(i))
                    End If
                Next i
            Loop While lPcm.Count < 19200 / 2 'smx min size required to send a PCM sample. SmxSample requires min. 19200 bytes.

            ' Create an empty media sample.
            hr = NativeMethods.MFCreateSample(sample)
            ' Turns a failing HRESULT into an exception, which the Catch maps to TrackDeleted.
            Marshal.ThrowExceptionForHR(hr)

            '
            ' Set the sample duration.
            '
            blockDuration = TimeSpan.FromSeconds((lPcm.Count / 48000) / 2)
            ' Ticks are 100 ns units, the Media Foundation time unit. 9600 shorts give 0.1 s =
            ' 1000000.
            Dim duration_100nanoSec As Long = blockDuration.Ticks

            sample.SetSampleDuration(duration_100nanoSec)

            ' Set the sample time stamp.
            sample.SetSampleTime(_currentTime.Ticks)

            '
            ' Allocate a media buffer. Create Buffer for the audio data.
            '
            hr = NativeMethods.MFCreateMemoryBuffer(CUInt(lPcm.Count * 2), mediaBuffer)
            ' Two bytes per Short.
            Marshal.ThrowExceptionForHR(hr)

            ' Set the current length of the data in the buffer.
            mediaBuffer.SetCurrentLength(lPcm.Count * 2) '2 Bytes per Sample.

            Dim targetPtr As IntPtr = Nothing
            Dim maxLength As Integer
            Dim currentLength As Integer

            '
            ' Copy audio data to the media buffer.
            '
            mediaBuffer.Lock(targetPtr, maxLength, currentLength)

            ' maxLength is in bytes; halving it gives the number of Shorts to copy.
            Marshal.Copy(lPcm.ToArray, 0, targetPtr, maxLength / 2)

            ' Lock and Unlock must stay paired before the buffer is added to the sample.
            mediaBuffer.Unlock()

            ' Add the media buffer to the media sample.
            sample.AddBuffer(mediaBuffer)

            ' Set Sample Fields.
            sampleTime = _currentTime
            sampleDuration = blockDuration
            ' Success leaves trackFlags at its default. _currentTime then advances, so the next
            ' sample starts where this one ends.
            hr = 0

            ' _currentTime is beginning time of a media sample. 
            _currentTime += blockDuration

        Catch ex As Exception
            ' The caller gets the HRESULT and TrackDeleted instead of an exception.
            hr = ex.HResult
            trackFlags = SmxSample.TrackFlags.TrackDeleted
            sample = Nothing
            'I was trying to fix a Dispose issue.
            ' I was seting a COM object to NullPointer. - I think this was trying to make the Netwok DEBUG object mirror some NULL (IDisposable object).
            Call FinalReleaseComObject(sample, "sample")
            Call FinalReleaseComObject(mediaBuffer, "mediaBuffer")
            AppendException(DebugMode.Maximum, ex)

        Finally
            ' Runs on every exit path, including the GoTo exits, so a result is always returned.
            pcmBlock = New SmxSampleInfo( _
                    hr, _
                    trackFlags, _
                    sample, _
                    sampleTime, _
                    sampleDuration _
                    )
            '
            ' Do not Release the media buffer (mediaBuffer) and media buffer (sample) here
            ' Make enough buffers and send to the smx network.
            '
            ExitMethod(DebugMode.Maximum)
        End Try
Done:
        Return pcmBlock
    End Function

#Region "IDisposable"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes and destroys the native handle once; later calls do nothing.
        If Not Me.disposedValue Then
            CloseFile(_OpusApi)
            DestroyApi(_OpusApi)
        End If

        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

    ''' <summary>
    ''' Instances are made only through CreateFromUrlAsync.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Async Function CreateFromUrlAsync( _
            url As String, _
            openTimeout As TimeSpan _
            ) As Task(Of SmxOpusReader)
        '
        ' Do not wrap this method in a try/catch block. 
        '
        EnterMethod()

        Dim smxStream As SmxOpusReader = Nothing

        '
        ' openTimeout must be greater than the HTTP Request time-out.
        '
        ' WMP automatically retries a failed Open Url request up to 3-times.
        '
        If openTimeout <= TimeSpan.Zero Then openTimeout = TimeSpan.FromSeconds(4)

        '
        ' Commit to Creating an SmxOpusFileStream.
        '   Must Dispose() SmxOpusFileStream upon failure.
        '
        Try
            smxStream = New SmxOpusReader

            Await smxStream.OpenFileAsync(url, openTimeout)

            Return smxStream

        Catch ex As TaskCanceledException
            smxStream?.Dispose()
            smxStream = Nothing
            ' Turns a cancellation into a TimeoutException for the caller.
            Throw New TimeoutException($"A timeout occurred ({openTimeout}) attempting to open the Media 'url'")

        Catch ex As Exception
            '
            ' CreateFromUrlAsync failed.
            '
            smxStream?.Dispose()
            smxStream = Nothing
            Throw

        Finally
            ExitMethod()
        End Try

    End Function

    Private Async Function OpenFileAsync( _
            ByVal path As String, _
            ByVal openTimeout As TimeSpan _
            ) As Task
        Dim asyncCallback As New SmxAsyncCallback
        asyncCallback.OpusReader = Me
        asyncCallback.FilePath = path

        If openTimeout <= TimeSpan.Zero Then
            openTimeout = TimeSpan.FromSeconds(4)
        End If

        Try
            ' The token keeps the task from starting late; an OpenFile still running when the
            ' timeout ends is no longer awaited.
            Using cts As New Threading.CancellationTokenSource(openTimeout)
                Dim openTask As Task = Task.Run(AddressOf asyncCallback.OpenFile, cts.Token)
                If Await Task.WhenAny(openTask, Task.Delay(openTimeout)) IsNot openTask Then Throw New TaskCanceledException(openTask)
                Await openTask
            End Using
        Catch ex As TaskCanceledException
            Throw New TimeoutException($"A timeout occurred ({openTimeout}) attempting to open the Media 'url'")
        Catch ex As Exception
            Throw
        End Try

        '
        ' Done.
        '
    End Function 'OpenFileAsync

    '
    ' Sealed Class is a container for the callback OpenFile on a seperate thread.
    ' This is to prevent an Open hang deadlock on sequential Opens.
    '
    Friend NotInheritable Class SmxAsyncCallback

        Public FilePath As String
        Public OpusReader As SmxOpusReader

        ' I/O intensive (must use another thread) to prevent the file reading from deadlocking the app. - WM_QUIT.
        Friend Sub OpenFile()
            ' A failed open surfaces as an IOException through the awaited task.
            Dim hr As OpusErrorCodeEnum = OpusApi.OpenFile(OpusReader._OpusApi, FilePath)
            If hr <> OpusErrorCodeEnum.NoError Then
                Throw New IO.IOException( _
                        $"Could not open the Media '{FilePath}', error code {hr}.")
            End If
            ' Runs on the worker thread only after a successful open and fills in Duration and
            ' WaveFormat.
            OpusReader.OnFileOpened()
        End Sub
    End Class 'SmxAsyncCallback

End Class 'SmxOpusReader

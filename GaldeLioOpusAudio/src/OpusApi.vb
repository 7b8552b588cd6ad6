''' <summary>
''' Opus file decoding by integer handle: CreateApi gives a handle, OpenFile opens an .opus (Ogg Opus)
''' file on it, and ReadFile returns 16-bit PCM at 48 kHz. The decoding is done by libopusfile
''' (Debian package libopusfile0).
''' </summary>
Public NotInheritable Class OpusApi

    Private Const LibOpusFile As String = "libopusfile.so.0"

    Private Shared ReadOnly _Files As New Dictionary(Of Integer, IntPtr)
    Private Shared _LastHandle As Integer

#Region "libopusfile"

    <DllImport(LibOpusFile)>
    Private Shared Function op_open_file(<MarshalAs(UnmanagedType.LPStr)> path As String, ByRef [error] As Integer) As IntPtr
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Sub op_free(file As IntPtr)
    End Sub

    <DllImport(LibOpusFile)>
    Private Shared Function op_head(file As IntPtr, link As Integer) As IntPtr
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Function op_pcm_total(file As IntPtr, link As Integer) As Long
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Function op_pcm_seek(file As IntPtr, offset As Long) As Integer
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Function op_channel_count(file As IntPtr, link As Integer) As Integer
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Function op_read(file As IntPtr, pcm As Short(), bufferSize As Integer, ByRef link As Integer) As Integer
    End Function

    <DllImport(LibOpusFile)>
    Private Shared Function op_read_stereo(file As IntPtr, pcm As Short(), bufferSize As Integer) As Integer
    End Function

#End Region

    ''' <summary>
    ''' Returns a new handle with no file open on it.
    ''' </summary>
    Public Shared Function CreateApi() As Integer
        SyncLock _Files
            _LastHandle += 1
            _Files.Add(_LastHandle, IntPtr.Zero)
            Return _LastHandle
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes any file still open and frees the handle.
    ''' </summary>
    Public Shared Sub DestroyApi(handle As Integer)
        CloseFile(handle)
        SyncLock _Files
            _Files.Remove(handle)
        End SyncLock
    End Sub

    Public Shared Function OpenFile(handle As Integer, path As String) As OpusErrorCodeEnum
        Dim result As Integer
        Dim file As IntPtr = op_open_file(path, result)
        If file <> IntPtr.Zero Then
            CloseFile(handle)
            SyncLock _Files
                _Files(handle) = file
            End SyncLock
        End If
        Return CType(result, OpusErrorCodeEnum)
    End Function

    Public Shared Sub CloseFile(handle As Integer)
        Dim file As IntPtr
        SyncLock _Files
            If Not _Files.TryGetValue(handle, file) Then Return
            _Files(handle) = IntPtr.Zero
        End SyncLock
        If file <> IntPtr.Zero Then op_free(file)
    End Sub

    ''' <summary>
    ''' The identification header of the file's current link.
    ''' </summary>
    Public Shared Sub GetHeader(handle As Integer, ByRef header As OpusApiHeader)
        header = Marshal.PtrToStructure(Of OpusApiHeader)(op_head(GetFile(handle), -1))
    End Sub

    ''' <summary>
    ''' The length of the whole file in samples per channel at 48 kHz, or 0 when it cannot be told.
    ''' </summary>
    Public Shared Sub GetSampleCount(handle As Integer, ByRef count As Long)
        count = Math.Max(0, op_pcm_total(GetFile(handle), -1))
    End Sub

    ''' <summary>
    ''' Moves to a position given in samples per channel at 48 kHz.
    ''' </summary>
    Public Shared Function SeekFile(handle As Integer, position As Long) As OpusErrorCodeEnum
        Return CType(op_pcm_seek(GetFile(handle), position), OpusErrorCodeEnum)
    End Function

    ''' <summary>
    ''' Decodes the next packet into pcm, interleaved, and returns the samples read per channel: 0 at
    ''' the end of the file, negative on an error. Mono and stereo keep their channels; files with more
    ''' are mixed down to stereo.
    ''' </summary>
    Public Shared Function ReadFile(handle As Integer, pcm As Short(), count As Integer, ByRef channels As Integer) As Integer
        Dim file As IntPtr = GetFile(handle)
        channels = op_channel_count(file, -1)
        If channels > 2 Then
            channels = 2
            Return op_read_stereo(file, pcm, count)
        End If
        Return op_read(file, pcm, count, Nothing)
    End Function

    Private Shared Function GetFile(handle As Integer) As IntPtr
        SyncLock _Files
            Dim file As IntPtr
            If Not _Files.TryGetValue(handle, file) OrElse file = IntPtr.Zero Then
                Throw New InvalidOperationException($"No Opus file is open on handle {handle}.")
            End If
            Return file
        End SyncLock
    End Function

End Class

''' <summary>
''' The start of an Opus identification header, as libopusfile lays it out.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure OpusApiHeader
    Public Version As Integer
    Public ChannelCount As Integer
    Public PreSkip As UInteger
    Public InputSampleRate As UInteger
    Public OutputGain As Integer
End Structure

''' <summary>
''' Results of the file calls: 0 for success, otherwise libopusfile's negative error codes.
''' </summary>
Public Enum OpusErrorCodeEnum
    NoError = 0
    ''' <summary>
    ''' The seek could not find its target in the file (libopusfile's OP_EBADLINK).
    ''' </summary>
    LinearSearchFailed = -137
End Enum

' Stand-in for the Windows libraries that the player calls through NativeMethods (mfplat,
' mfreadwrite, mf, propsys, kernel32, avrt and ole32). Each function does its work on the managed
' stand-in objects of this folder instead of on Windows.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation

Friend NotInheritable Class NativeMethods

    Public Const MF_SDK_VERSION As Integer = &H2
    Public Const MF_API_VERSION As Integer = &H70
    Public Const MFSTARTUP_FULL As Integer = 0

    Private Const E_NOTIMPL As Integer = &H80004001
    Private Const MF_E_UNSUPPORTED_SERVICE As Integer = &HC00D36BA

    Public Shared Function MFStartup(version As Integer, flags As Integer) As Integer
        Return 0
    End Function

    Public Shared Function MFShutdown() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' There is no DirectSound here: like Windows for a library it cannot find, no module is loaded.
    ''' </summary>
    Public Shared Function LoadLibraryW(fileName As String) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function GetProcAddress(moduleHandle As IntPtr, procName As String) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function FreeLibrary(moduleHandle As IntPtr) As Boolean
        Return moduleHandle <> IntPtr.Zero
    End Function

    Public Shared Function MFCreateSample(ByRef sample As IMFSample) As Integer
        sample = New Sample
        Return 0
    End Function

    Public Shared Function MFCreateMemoryBuffer(maxLength As UInteger, ByRef buffer As IMFMediaBuffer) As Integer
        buffer = New MediaBuffer(CInt(maxLength))
        Return 0
    End Function

    Public Shared Function MFCreateSourceReaderFromMediaSource(source As IMFMediaSource, attributes As IMFAttributes, ByRef reader As IMFSourceReader) As Integer
        reader = New SourceReader(DirectCast(source, WaveMediaSource))
        Return 0
    End Function

    Public Shared Function MFCreateMediaType(ByRef mediaType As IMFMediaType) As Integer
        mediaType = New MediaAttributes
        Return 0
    End Function

    Public Shared Function MFCreateAttributes(ByRef attributes As IMFAttributes, initialSize As Integer) As Integer
        attributes = New MediaAttributes
        Return 0
    End Function

    ''' <summary>
    ''' The capture endpoint named by the attributes, as a live source of its line input
    ''' (CaptureSource.vb).
    ''' </summary>
    Public Shared Function MFCreateDeviceSource(attributes As IMFAttributes, ByRef source As IMFMediaSource) As Integer
        source = CaptureSource.Create(CStr(DirectCast(attributes, MediaAttributes).Values(Guids.Attributes.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_AUDCAP_ENDPOINT_ID)))
        Return 0
    End Function

    Public Shared Function PSCreateMemoryPropertyStore(ByRef riid As Guid, ByRef store As IntPtr) As Integer
        store = Marshal.GetIUnknownForObject(New MemoryPropertyStore)
        Return 0
    End Function

    Public Shared Function MFCreateSourceResolver(ByRef resolver As IMFSourceResolver) As Integer
        resolver = New SourceResolver
        Return 0
    End Function

    ''' <summary>
    ''' A media source gives its metadata provider; no other service is stood in.
    ''' </summary>
    Public Shared Function MFGetService(obj As Object, service As Guid, riid As Guid, ByRef result As Object) As Integer
        If service = Guids.Services.MF_METADATA_PROVIDER_SERVICE AndAlso TypeOf obj Is IMFMetadataProvider Then
            result = obj
            Return 0
        End If
        Return MF_E_UNSUPPORTED_SERVICE
    End Function

    ''' <summary>
    ''' There is no multimedia class scheduler here; the thread gets the highest priority instead.
    ''' </summary>
    Public Shared Function AvSetMmThreadCharacteristics(taskName As String, ByRef taskIndex As UInt32) As IntPtr
        Thread.CurrentThread.Priority = ThreadPriority.Highest
        taskIndex = 1
        Return New IntPtr(1)
    End Function

    Public Shared Function AvRevertMmThreadCharacteristics(handle As IntPtr) As Boolean
        Thread.CurrentThread.Priority = ThreadPriority.Normal
        Return True
    End Function

End Class

Namespace COM

    Friend NotInheritable Class NativeMethods

        Private Const VT_LPWSTR As Short = 31
        Private Const VT_VECTOR As Short = &H1000

        ''' <summary>
        ''' Frees the strings that a PROPVARIANT holds, one or a counted array of them, and empties it.
        ''' </summary>
        Public Shared Function PropVariantClear(ByRef value As PropVariant) As Integer
            If value.vt = VT_LPWSTR Then
                Marshal.FreeCoTaskMem(value.pointerValue)
            ElseIf value.vt = (VT_VECTOR Or VT_LPWSTR) Then
                For i As Integer = 0 To value.blobVal.Length - 1
                    Marshal.FreeCoTaskMem(Marshal.ReadIntPtr(value.blobVal.Data, i * IntPtr.Size))
                Next
                Marshal.FreeCoTaskMem(value.blobVal.Data)
            End If
            value = New PropVariant
            Return 0
        End Function

    End Class

End Namespace

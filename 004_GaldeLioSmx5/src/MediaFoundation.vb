Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM

' Declarations of the Media Foundation interfaces that the player uses. Members keep the native
' vtable order. A _VtblGapN_M member stands for M native methods that are not called here, so that
' the members after it keep their slots.
Namespace MediaFoundation

    <Flags>
    Public Enum MF_SOURCE_READER_FLAG
        None = 0
        MF_SOURCE_READERF_ENDOFSTREAM = &H2
    End Enum

    <Flags>
    Public Enum MFMediaSourceCharacteristics
        MFMEDIASOURCE_CAN_SEEK = &H2
        MFMEDIASOURCE_CAN_PAUSE = &H4
    End Enum

    <ComImport, Guid("2CD2D921-C447-44A7-A13C-4ADABFC247E3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFAttributes
        Sub _VtblGap1_18()
        Sub SetUINT32(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, value As Integer)
        Sub _VtblGap2_2()
        Sub SetGUID(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, <MarshalAs(UnmanagedType.LPStruct)> value As Guid)
        Sub SetString(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, <MarshalAs(UnmanagedType.LPWStr)> value As String)
    End Interface

    <ComImport, Guid("44AE0FA8-EA31-4109-8D2E-4CAE4997C555"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMediaType
        Sub _VtblGap1_4()
        Sub GetUINT32(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, ByRef value As UInteger)
        Sub _VtblGap2_13()
        Sub SetUINT32(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, value As UInteger)
        Sub _VtblGap3_2()
        Sub SetGUID(<MarshalAs(UnmanagedType.LPStruct)> key As Guid, <MarshalAs(UnmanagedType.LPStruct)> value As Guid)
    End Interface

    <ComImport, Guid("045FA593-8799-42B8-BC8D-8968C6453507"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMediaBuffer
        Sub Lock(ByRef buffer As IntPtr, ByRef maxLength As Integer, ByRef currentLength As Integer)
        Sub Unlock()
        Sub _VtblGap1_1()
        Sub SetCurrentLength(currentLength As Integer)
    End Interface

    ''' <summary>
    ''' The 30 IMFAttributes methods come first in the native vtable, then the two sample flag
    ''' methods.
    ''' </summary>
    <ComImport, Guid("C40A00F2-B93A-4D80-AE8C-5A1C634F58E4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFSample
        Sub _VtblGap1_32()
        Sub GetSampleTime(ByRef sampleTime As Long)
        Sub SetSampleTime(sampleTime As Long)
        Sub GetSampleDuration(ByRef sampleDuration As Long)
        Sub SetSampleDuration(sampleDuration As Long)
        Sub _VtblGap2_2()
        Sub ConvertToContiguousBuffer(ByRef buffer As IMFMediaBuffer)
        Sub AddBuffer(buffer As IMFMediaBuffer)
    End Interface

    <ComImport, Guid("03CB2711-24D7-4DB6-A17F-F3A7A479A536"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFPresentationDescriptor
    End Interface

    ''' <summary>
    ''' The four IMFMediaEventGenerator methods and GetCharacteristics come first in the native
    ''' vtable.
    ''' </summary>
    <ComImport, Guid("279A808D-AEC7-40C8-9C6B-A6B492C78A66"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMediaSource
        Sub _VtblGap1_5()
        Sub CreatePresentationDescriptor(ByRef presentationDescriptor As IMFPresentationDescriptor)
        Sub _VtblGap2_3()
        Sub Shutdown()
    End Interface

    <ComImport, Guid("70AE66F2-C809-4E4F-8915-BDCB406B7993"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFSourceReader
        Sub _VtblGap1_1()
        Sub SetStreamSelection(streamIndex As UInteger, <MarshalAs(UnmanagedType.Bool)> selected As Boolean)
        Sub _VtblGap2_1()
        Sub GetCurrentMediaType(streamIndex As UInteger, ByRef mediaType As IMFMediaType)
        Sub SetCurrentMediaType(streamIndex As UInteger, reserved As IntPtr, mediaType As IMFMediaType)
        ''' <summary>
        ''' position points to a PROPVARIANT; with the empty time format it holds 100 ns units.
        ''' </summary>
        Sub SetCurrentPosition(<MarshalAs(UnmanagedType.LPStruct)> timeFormat As Guid, position As IntPtr)
        <PreserveSig> Function ReadSample(streamIndex As UInteger, controlFlags As Integer, ByRef actualStreamIndex As UInteger,
                                          ByRef streamFlags As MF_SOURCE_READER_FLAG, ByRef timestamp As Long, ByRef sample As IMFSample) As Integer
        Sub Flush(streamIndex As UInteger)
        Sub _VtblGap3_1()
        <PreserveSig> Function GetPresentationAttribute(streamIndex As UInteger, <MarshalAs(UnmanagedType.LPStruct)> attribute As Guid, ByRef value As PropVariant) As Integer
    End Interface

    <ComImport, Guid("AC6B7889-0740-4D51-8619-905994A55CC6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFAsyncResult
        Sub _VtblGap1_1()
        <PreserveSig> Function GetStatus() As Integer
    End Interface

    <ComImport, Guid("A27003CF-2354-4F2A-8D6A-AB7CFF15437E"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFAsyncCallback
        <PreserveSig> Function GetParameters(ByRef flags As UIntPtr, ByRef queue As UIntPtr) As Integer
        Sub Invoke(asyncResult As IMFAsyncResult)
    End Interface

    <ComImport, Guid("FBE5A32D-A497-4B61-BB85-97B1A848A6E3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFSourceResolver
        Sub _VtblGap1_2()
        Sub BeginCreateObjectFromURL(<MarshalAs(UnmanagedType.LPWStr)> url As String, flags As UInt32, properties As IPropertyStore,
                                     <MarshalAs(UnmanagedType.IUnknown)> ByRef cancelCookie As Object, callback As IntPtr, state As IntPtr)
        <PreserveSig> Function EndCreateObjectFromURL(result As IMFAsyncResult, ByRef objectType As Integer, <MarshalAs(UnmanagedType.IUnknown)> ByRef [object] As Object) As Integer
        Sub _VtblGap2_2()
        Sub CancelObjectCreation(<MarshalAs(UnmanagedType.IUnknown)> cancelCookie As Object)
    End Interface

    <ComImport, Guid("56181D2D-E221-4ADB-B1C8-3CEE6A53F76F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMetadataProvider
        Sub GetMFMetadata(presentationDescriptor As IMFPresentationDescriptor, streamId As Integer, flags As Integer, ByRef metadata As IMFMetadata)
    End Interface

    <ComImport, Guid("F88CFB8C-EF16-4991-B450-CB8C69E51704"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMetadata
        Sub _VtblGap1_4()
        Sub GetProperty(<MarshalAs(UnmanagedType.LPWStr)> name As String, ByRef value As PropVariant)
        Sub _VtblGap2_1()
        ''' <summary>
        ''' The names come as a counted array of strings (VT_VECTOR | VT_LPWSTR).
        ''' </summary>
        Sub GetAllPropertyNames(ByRef names As PropVariant)
    End Interface

End Namespace

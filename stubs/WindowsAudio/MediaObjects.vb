' Stand-in for the Media Foundation and property-system objects that Windows creates on request:
' samples (MFCreateSample), memory buffers (MFCreateMemoryBuffer), attribute stores and media types
' (MFCreateAttributes, MFCreateMediaType) and memory property stores (PSCreateMemoryPropertyStore).
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM

Namespace MediaFoundation

    Friend Class Sample
        Implements IMFSample

        Private ReadOnly _Buffers As New List(Of IMFMediaBuffer)
        Private _Time As Long
        Private _Duration As Long

        Public Sub VtblGap1_32() Implements IMFSample._VtblGap1_32 : End Sub

        Public Sub GetSampleTime(ByRef sampleTime As Long) Implements IMFSample.GetSampleTime
            sampleTime = _Time
        End Sub

        Public Sub SetSampleTime(sampleTime As Long) Implements IMFSample.SetSampleTime
            _Time = sampleTime
        End Sub

        Public Sub GetSampleDuration(ByRef sampleDuration As Long) Implements IMFSample.GetSampleDuration
            sampleDuration = _Duration
        End Sub

        Public Sub SetSampleDuration(sampleDuration As Long) Implements IMFSample.SetSampleDuration
            _Duration = sampleDuration
        End Sub

        Public Sub VtblGap2_2() Implements IMFSample._VtblGap2_2 : End Sub

        ''' <summary>
        ''' The one buffer, or a new buffer holding all of them in turn.
        ''' </summary>
        Public Sub ConvertToContiguousBuffer(ByRef buffer As IMFMediaBuffer) Implements IMFSample.ConvertToContiguousBuffer
            If _Buffers.Count = 1 Then
                buffer = _Buffers(0)
                Return
            End If
            Dim parts = _Buffers.Cast(Of MediaBuffer)().ToList()
            Dim joined As New MediaBuffer(parts.Sum(Function(p) p.CurrentLength))
            Dim offset As Integer
            For Each part As MediaBuffer In parts
                Dim data(part.CurrentLength - 1) As Byte
                Marshal.Copy(part.Data, data, 0, data.Length)
                Marshal.Copy(data, 0, joined.Data + offset, data.Length)
                offset += data.Length
            Next
            joined.SetCurrentLength(offset)
            buffer = joined
        End Sub

        Public Sub AddBuffer(buffer As IMFMediaBuffer) Implements IMFSample.AddBuffer
            _Buffers.Add(buffer)
        End Sub

    End Class

    ''' <summary>
    ''' A block of unmanaged memory, freed when the buffer is collected.
    ''' </summary>
    Friend Class MediaBuffer
        Implements IMFMediaBuffer

        Private Const E_INVALIDARG As Integer = &H80070057

        Public ReadOnly Property Data As IntPtr
        Public ReadOnly Property MaxLength As Integer
        Public ReadOnly Property CurrentLength As Integer

        Public Sub New(maxLength As Integer)
            _MaxLength = maxLength
            _Data = Marshal.AllocHGlobal(Math.Max(1, maxLength))
        End Sub

        Protected Overrides Sub Finalize()
            Marshal.FreeHGlobal(_Data)
            MyBase.Finalize()
        End Sub

        Public Sub Lock(ByRef buffer As IntPtr, ByRef maxLength As Integer, ByRef currentLength As Integer) Implements IMFMediaBuffer.Lock
            buffer = _Data
            maxLength = _MaxLength
            currentLength = _CurrentLength
        End Sub

        Public Sub Unlock() Implements IMFMediaBuffer.Unlock
        End Sub

        Public Sub VtblGap1_1() Implements IMFMediaBuffer._VtblGap1_1 : End Sub

        Public Sub SetCurrentLength(currentLength As Integer) Implements IMFMediaBuffer.SetCurrentLength
            If currentLength < 0 OrElse currentLength > _MaxLength Then Throw New COMException("Longer than the buffer.", E_INVALIDARG)
            _CurrentLength = currentLength
        End Sub

    End Class

    ''' <summary>
    ''' An attribute store, which is also what a media type is.
    ''' </summary>
    Friend Class MediaAttributes
        Implements IMFAttributes, IMFMediaType

        Private Const MF_E_ATTRIBUTENOTFOUND As Integer = &HC00D36E6

        Public ReadOnly Property Values As New Dictionary(Of Guid, Object)

        Public Sub AttributesGap1_18() Implements IMFAttributes._VtblGap1_18 : End Sub
        Public Sub AttributesGap2_2() Implements IMFAttributes._VtblGap2_2 : End Sub
        Public Sub MediaTypeGap1_4() Implements IMFMediaType._VtblGap1_4 : End Sub
        Public Sub MediaTypeGap2_13() Implements IMFMediaType._VtblGap2_13 : End Sub
        Public Sub MediaTypeGap3_2() Implements IMFMediaType._VtblGap3_2 : End Sub

        Public Sub GetUINT32(key As Guid, ByRef value As UInteger) Implements IMFMediaType.GetUINT32
            If Not Values.ContainsKey(key) Then Throw New COMException("No such attribute.", MF_E_ATTRIBUTENOTFOUND)
            ' Unlike Media Foundation, which fails with MF_E_INVALIDTYPE when the stored attribute
            ' is not a UINT32, this stub converts any stored value with CUInt. A string of digits
            ' therefore reads as a number, and a Guid throws an InvalidCastException.
            value = CUInt(Values(key))
        End Sub

        Public Sub SetUINT32(key As Guid, value As UInteger) Implements IMFMediaType.SetUINT32
            Values(key) = value
        End Sub

        Public Sub SetUINT32(key As Guid, value As Integer) Implements IMFAttributes.SetUINT32
            Values(key) = CUInt(value)
        End Sub

        Public Sub SetGUID(key As Guid, value As Guid) Implements IMFAttributes.SetGUID, IMFMediaType.SetGUID
            Values(key) = value
        End Sub

        Public Sub SetString(key As Guid, value As String) Implements IMFAttributes.SetString
            Values(key) = value
        End Sub

    End Class

    Friend Class MemoryPropertyStore
        Implements IPropertyStore

        Private ReadOnly _Values As New Dictionary(Of PropertyKey, PropVariant)

        Public Sub VtblGap1_2() Implements IPropertyStore._VtblGap1_2 : End Sub

        ''' <summary>
        ''' A key never set gives an empty value.
        ''' </summary>
        Public Sub GetValue(ByRef key As PropertyKey, ByRef value As PropVariant) Implements IPropertyStore.GetValue
            If Not _Values.TryGetValue(key, value) Then value = New PropVariant
        End Sub

        Public Sub SetValue(ByRef key As PropertyKey, ByRef value As PropVariant) Implements IPropertyStore.SetValue
            ' Unlike a Windows memory property store, which keeps its own copy of the value, this
            ' stub keeps the PROPVARIANT structure as given. Any string memory it points to stays
            ' shared with the caller, and GetValue hands the same pointers back.
            _Values(key) = value
        End Sub

    End Class

End Namespace

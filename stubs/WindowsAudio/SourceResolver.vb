' Stand-in for the Media Foundation source resolver and the media sources it makes. It opens WAV
' files of 16-bit PCM, named by a path or a file:// URL, for files and streams alike; it works on a
' thread-pool thread and calls back as Media Foundation does. A source gives the tags of the file's
' LIST/INFO chunk (INAM, IART, ...) through its metadata provider.
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM

Namespace MediaFoundation

    Friend Class SourceResolver
        Implements IMFSourceResolver

        Public Sub VtblGap1_2() Implements IMFSourceResolver._VtblGap1_2 : End Sub

        ''' <summary>
        ''' The flags and the property store are ignored. A WAV media source is made whatever the
        ''' flags ask for, where Media Foundation makes a byte stream when MF_RESOLUTION_BYTESTREAM
        ''' is asked for.
        ''' </summary>
        Public Sub BeginCreateObjectFromURL(url As String, flags As UInteger, properties As IPropertyStore, ByRef cancelCookie As Object, callback As IntPtr, state As IntPtr) Implements IMFSourceResolver.BeginCreateObjectFromURL
            Dim client As IMFAsyncCallback = DirectCast(Marshal.GetObjectForIUnknown(callback), IMFAsyncCallback)
            cancelCookie = Nothing
            Task.Run(
                Sub()
                    ' The state pointer is not kept, so the result given to the callback carries
                    ' no caller state, unlike Media Foundation, which hands that state back
                    ' through the result.
                    Dim result As New AsyncResult
                    Try
                        result.Object = New WaveMediaSource(url)
                    Catch ex As Exception
                        result.Status = ex.HResult
                    End Try
                    client.Invoke(result)
                End Sub)
        End Sub

        Public Function EndCreateObjectFromURL(result As IMFAsyncResult, ByRef objectType As Integer, ByRef [object] As Object) As Integer Implements IMFSourceResolver.EndCreateObjectFromURL
            Dim asyncResult As AsyncResult = DirectCast(result, AsyncResult)
            ' MF_OBJECT_MEDIASOURCE
            objectType = 0
            [object] = asyncResult.Object
            Return asyncResult.Status
        End Function

        Public Sub VtblGap2_2() Implements IMFSourceResolver._VtblGap2_2 : End Sub

        ''' <summary>
        ''' An open is never held up, so there is nothing to cancel.
        ''' </summary>
        Public Sub CancelObjectCreation(cancelCookie As Object) Implements IMFSourceResolver.CancelObjectCreation
        End Sub

    End Class

    Friend Class AsyncResult
        Implements IMFAsyncResult

        Public Property Status As Integer
        Public Property [Object] As Object

        Public Sub VtblGap1_1() Implements IMFAsyncResult._VtblGap1_1 : End Sub

        Public Function GetStatus() As Integer Implements IMFAsyncResult.GetStatus
            Return Status
        End Function

    End Class

    Friend Class PresentationDescriptor
        Implements IMFPresentationDescriptor
    End Class

    ''' <summary>
    ''' A WAV file: its format, where its samples are, and its INFO tags.
    ''' </summary>
    Friend Class WaveMediaSource
        Implements IMFMediaSource, IMFMetadataProvider

        Private Const MF_E_UNSUPPORTED_BYTESTREAM_TYPE As Integer = &HC00D36C4

        Public ReadOnly Property Path As String
        Public ReadOnly Property Channels As Integer
        Public ReadOnly Property SampleRate As Integer
        Public ReadOnly Property BlockAlign As Integer
        Public ReadOnly Property DataOffset As Long
        Public ReadOnly Property Frames As Long
        Public ReadOnly Property Tags As New Dictionary(Of String, String)
        ''' <summary>
        ''' A capture endpoint's line input: read in real time, over and over, never ending.
        ''' </summary>
        Public Property IsLive As Boolean

        Public Sub New(url As String)
            _Path = If(url.StartsWith("file:", StringComparison.OrdinalIgnoreCase), New Uri(url).LocalPath, url)
            Dim bitsPerSample As Integer
            Using reader As New BinaryReader(File.OpenRead(_Path))
                If New String(reader.ReadChars(4)) <> "RIFF" Then Throw New COMException("Not a RIFF file.", MF_E_UNSUPPORTED_BYTESTREAM_TYPE)
                reader.ReadInt32()
                If New String(reader.ReadChars(4)) <> "WAVE" Then Throw New COMException("Not a WAVE file.", MF_E_UNSUPPORTED_BYTESTREAM_TYPE)
                Do While reader.BaseStream.Position + 8 <= reader.BaseStream.Length
                    Dim id As String = New String(reader.ReadChars(4))
                    Dim size As Integer = reader.ReadInt32()
                    Dim chunkEnd As Long = reader.BaseStream.Position + size + (size And 1)
                    Select Case id
                        Case "fmt "
                            Dim formatTag As Integer = reader.ReadUInt16()
                            _Channels = reader.ReadUInt16()
                            _SampleRate = reader.ReadInt32()
                            reader.ReadInt32()
                            _BlockAlign = reader.ReadUInt16()
                            bitsPerSample = reader.ReadUInt16()
                            ' WAVE_FORMAT_PCM, or WAVE_FORMAT_EXTENSIBLE taken as PCM.
                            If formatTag <> 1 AndAlso formatTag <> &HFFFE Then bitsPerSample = 0
                        Case "data"
                            _DataOffset = reader.BaseStream.Position
                            _Frames = If(_BlockAlign > 0, size \ _BlockAlign, 0)
                        Case "LIST"
                            If New String(reader.ReadChars(4)) = "INFO" Then
                                Do While reader.BaseStream.Position + 8 <= chunkEnd
                                    Dim tag As String = New String(reader.ReadChars(4))
                                    Dim tagSize As Integer = reader.ReadInt32()
                                    Tags(tag) = Text.Encoding.UTF8.GetString(reader.ReadBytes(tagSize)).TrimEnd(ChrW(0))
                                    If (tagSize And 1) = 1 Then reader.ReadByte()
                                Loop
                            End If
                    End Select
                    reader.BaseStream.Position = chunkEnd
                Loop
            End Using
            If bitsPerSample <> 16 OrElse _DataOffset = 0 Then Throw New COMException("Only 16-bit PCM WAV files are stood in.", MF_E_UNSUPPORTED_BYTESTREAM_TYPE)
        End Sub

        Public ReadOnly Property Duration As TimeSpan
            Get
                Return TimeSpan.FromTicks(Frames * TimeSpan.TicksPerSecond \ SampleRate)
            End Get
        End Property

        Public Sub VtblGap1_5() Implements IMFMediaSource._VtblGap1_5 : End Sub

        Public Sub CreatePresentationDescriptor(ByRef presentationDescriptor As IMFPresentationDescriptor) Implements IMFMediaSource.CreatePresentationDescriptor
            presentationDescriptor = New PresentationDescriptor
        End Sub

        Public Sub VtblGap2_3() Implements IMFMediaSource._VtblGap2_3 : End Sub

        ''' <summary>
        ''' The file is only open while a reader reads it, so there is nothing to shut.
        ''' </summary>
        Public Sub Shutdown() Implements IMFMediaSource.Shutdown
        End Sub

        Public Sub GetMFMetadata(presentationDescriptor As IMFPresentationDescriptor, streamId As Integer, flags As Integer, ByRef metadata As IMFMetadata) Implements IMFMetadataProvider.GetMFMetadata
            metadata = New Metadata(Tags)
        End Sub

    End Class

    ''' <summary>
    ''' Named string properties; the strings are handed out in task memory, as Media Foundation does.
    ''' </summary>
    Friend Class Metadata
        Implements IMFMetadata

        Private Const VT_LPWSTR As Short = 31
        Private Const VT_VECTOR As Short = &H1000
        Private Const MF_E_PROPERTY_NOT_FOUND As Integer = &HC00D36E5

        Private ReadOnly _Properties As Dictionary(Of String, String)

        Public Sub New(properties As Dictionary(Of String, String))
            _Properties = properties
        End Sub

        Public Sub VtblGap1_4() Implements IMFMetadata._VtblGap1_4 : End Sub

        Public Sub GetProperty(name As String, ByRef value As PropVariant) Implements IMFMetadata.GetProperty
            If Not _Properties.ContainsKey(name) Then Throw New COMException($"No property '{name}'.", MF_E_PROPERTY_NOT_FOUND)
            value = New PropVariant With {.vt = VT_LPWSTR, .pointerValue = Marshal.StringToCoTaskMemUni(_Properties(name))}
        End Sub

        Public Sub VtblGap2_1() Implements IMFMetadata._VtblGap2_1 : End Sub

        Public Sub GetAllPropertyNames(ByRef names As PropVariant) Implements IMFMetadata.GetAllPropertyNames
            Dim list As String() = _Properties.Keys.ToArray()
            names = New PropVariant With {.vt = VT_VECTOR Or VT_LPWSTR}
            names.blobVal.Length = list.Length
            names.blobVal.Data = Marshal.AllocCoTaskMem(Math.Max(1, list.Length) * IntPtr.Size)
            For i As Integer = 0 To list.Length - 1
                Marshal.WriteIntPtr(names.blobVal.Data, i * IntPtr.Size, Marshal.StringToCoTaskMemUni(list(i)))
            Next
        End Sub

    End Class

End Namespace

' Stands in for Microsoft SQL Server: reads the client's TDS requests (ALL_HEADERS, RPC parameters with their TYPE_INFO and values).

''' <summary>
''' Reads a request message from the front, little-endian. Parameter values come out as .NET values, DBNull for NULL.
''' </summary>
Friend Class TdsRequestReader

    Private ReadOnly _Data As Byte()
    Private _Position As Integer

    Public Sub New(data As Byte())
        _Data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return _Position >= _Data.Length
        End Get
    End Property

    Public ReadOnly Property Position As Integer
        Get
            Return _Position
        End Get
    End Property

#Region "primitives"

    Public Function ReadByte() As Byte
        _Position += 1
        Return _Data(_Position - 1)
    End Function

    Public Function PeekByte() As Byte
        Return _Data(_Position)
    End Function

    Public Function ReadUShort() As Integer
        _Position += 2
        Return BitConverter.ToUInt16(_Data, _Position - 2)
    End Function

    Public Function ReadInt() As Integer
        _Position += 4
        Return BitConverter.ToInt32(_Data, _Position - 4)
    End Function

    Public Function ReadLong() As Long
        _Position += 8
        Return BitConverter.ToInt64(_Data, _Position - 8)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Buffer.BlockCopy(_Data, _Position, bytes, 0, count)
        _Position += count
        Return bytes
    End Function

    ''' <summary>UCS-2 text of <paramref name="characters"/> characters.</summary>
    Public Function ReadUnicode(characters As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(characters * 2))
    End Function

    Public Function ReadBVarChar() As String
        Return ReadUnicode(ReadByte())
    End Function

    ''' <summary>Skips ALL_HEADERS (transaction descriptor, outstanding requests), which every TDS 7.2+ request starts with.</summary>
    Public Sub SkipAllHeaders()
        Dim total As Integer = BitConverter.ToInt32(_Data, _Position)
        _Position += total
    End Sub

    ''' <summary>The rest of the message as UCS-2 text (the text of a SQL batch).</summary>
    Public Function ReadRemainingText() As String
        Return ReadUnicode((_Data.Length - _Position) \ 2)
    End Function

#End Region

#Region "parameters"

    ''' <summary>A parameter's TYPE_INFO.</summary>
    Friend Structure TypeInfo
        Public Type As Byte
        ''' <summary>Fixed length for the fixed types; otherwise the declared maximum.</summary>
        Public Length As Integer
        Public Scale As Byte
        Public Precision As Byte
        Public IsPlp As Boolean
        Public IsAnsi As Boolean
    End Structure

    ''' <summary>Reads TYPE_INFO; a type that the stand-in does not take is error 8009.</summary>
    Public Function ReadTypeInfo() As TypeInfo
        Dim info As New TypeInfo With {.Type = ReadByte()}
        Select Case info.Type
            Case &H1F
                info.Length = 0
            Case &H30, &H32
                info.Length = 1
            Case &H34
                info.Length = 2
            Case &H38, &H3A, &H3B, &H7A
                info.Length = 4
            Case &H3C, &H3D, &H3E, &H7F
                info.Length = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H25, &H2D
                info.Length = ReadByte()
            Case &H6A, &H6C, &H37, &H3F
                info.Length = ReadByte()
                info.Precision = ReadByte()
                info.Scale = ReadByte()
            Case &H28
                info.Length = 3
            Case &H2A
                info.Scale = ReadByte()
            Case &HA5, &HAD
                info.Length = ReadUShort()
                info.IsPlp = info.Length = &HFFFF
            Case &HA7, &HAF, &HE7, &HEF
                info.Length = ReadUShort()
                info.IsPlp = info.Length = &HFFFF
                info.IsAnsi = info.Type = &HA7 OrElse info.Type = &HAF
                ' The five collation bytes are skipped unread, and Decode reads every ANSI value
                ' as code page 1252, whereas SQL Server takes the code page from the collation
                ' sent here.
                ReadBytes(5)
            Case &H23, &H63
                info.Length = ReadInt()
                info.IsAnsi = info.Type = &H23
                ReadBytes(5)
            Case &H22
                info.Length = ReadInt()
            Case Else
                Throw New TSqlError(8009, 16, $"The stand-in does not take parameters of TDS type 0x{info.Type:X2}.")
        End Select
        Return info
    End Function

    ''' <summary>Reads a value of the type given.</summary>
    Public Function ReadValue(info As TypeInfo) As Object
        Select Case info.Type
            Case &H1F
                Return DBNull.Value
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H7A, &H3C, &H3D, &H3E, &H7F
                Return Decode(info, ReadBytes(info.Length))
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                If info.IsPlp Then Return Decode(info, ReadPlp())
                Dim length As Integer = ReadUShort()
                Return If(length = &HFFFF, DBNull.Value, Decode(info, ReadBytes(length)))
            Case &H23, &H63, &H22
                Dim length As Integer = ReadInt()
                Return If(length = -1, DBNull.Value, Decode(info, ReadBytes(length)))
            Case Else
                Dim length As Integer = ReadByte()
                Return If(length = 0, DBNull.Value, Decode(info, ReadBytes(length)))
        End Select
    End Function

    ''' <summary>A PLP value (the max types): total length, then chunks until a zero-length one; Nothing for NULL.</summary>
    Private Function ReadPlp() As Byte()
        Dim total As Long = ReadLong()
        If total = -1 Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = ReadInt()
            If chunk = 0 Then Exit Do
            data.Write(_Data, _Position, chunk)
            _Position += chunk
        Loop
        Return data.ToArray()
    End Function

    Private Shared Function Decode(info As TypeInfo, bytes As Byte()) As Object
        If bytes Is Nothing Then Return DBNull.Value
        Select Case info.Type
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case bytes.Length
                    Case 1
                        Return CInt(bytes(0))
                    Case 2
                        Return CInt(BitConverter.ToInt16(bytes, 0))
                    Case 4
                        Return BitConverter.ToInt32(bytes, 0)
                    Case Else
                        Return BitConverter.ToInt64(bytes, 0)
                End Select
            Case &H32, &H68
                Return bytes(0) <> 0
            Case &H3B, &H3E, &H6D
                Return If(bytes.Length = 4, CDbl(BitConverter.ToSingle(bytes, 0)), BitConverter.ToDouble(bytes, 0))
            Case &H7A, &H3C, &H6E
                Dim units As Long = If(bytes.Length = 4, BitConverter.ToInt32(bytes, 0),
                    (CLng(BitConverter.ToInt32(bytes, 0)) << 32) Or BitConverter.ToUInt32(bytes, 4))
                Return units / 10000D
            Case &H3A, &H3D, &H6F
                If bytes.Length = 4 Then
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2))
                End If
                Return New SqlDateTime(BitConverter.ToInt32(bytes, 0), BitConverter.ToInt32(bytes, 4)).Value
            Case &H24
                Return New Guid(bytes)
            Case &H6A, &H6C, &H37, &H3F
                Dim parts(3) As Integer
                For i As Integer = 0 To (bytes.Length - 1) \ 4 - 1
                    parts(i) = BitConverter.ToInt32(bytes, 1 + i * 4)
                Next
                Return New SqlDecimal(info.Precision, info.Scale, bytes(0) = 1, parts).Value
            Case &H28
                Return Date.MinValue.AddDays(bytes(0) Or (CInt(bytes(1)) << 8) Or (CInt(bytes(2)) << 16))
            Case &H2A
                ' datetime2: the time in units of 10^-scale seconds, then the days since 0001-01-01 in three bytes.
                Dim timeLength As Integer = bytes.Length - 3
                Dim units As Long = 0
                For i As Integer = timeLength - 1 To 0 Step -1
                    units = (units << 8) Or bytes(i)
                Next
                Dim days As Integer = bytes(timeLength) Or (CInt(bytes(timeLength + 1)) << 8) Or (CInt(bytes(timeLength + 2)) << 16)
                Return Date.MinValue.AddDays(days).AddTicks(units * CLng(10 ^ (7 - info.Scale)))
            Case &HA7, &HAF, &H23
                Return Encoding.GetEncoding(1252).GetString(bytes)
            Case &HE7, &HEF, &H63
                Return Encoding.Unicode.GetString(bytes)
            Case Else
                Return bytes
        End Select
    End Function

#End Region

End Class

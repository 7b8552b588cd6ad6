' Stands in for Microsoft SQL Server: writes the TDS 7.4 token stream of a reply (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE, ERROR ...).

''' <summary>
''' Builds the tokens of one reply message, little-endian as TDS wants them; <see cref="TdsSession"/> cuts it into packets.
''' </summary>
Friend Class TdsTokenWriter

#Region "token and type codes"

    Public Const TokenReturnStatus As Byte = &H79
    Public Const TokenColMetadata As Byte = &H81
    Public Const TokenError As Byte = &HAA
    Public Const TokenLoginAck As Byte = &HAD
    Public Const TokenRow As Byte = &HD1
    Public Const TokenEnvChange As Byte = &HE3
    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF

    Public Const DoneMore As UShort = &H1
    Public Const DoneError As UShort = &H2
    Public Const DoneCount As UShort = &H10
    Public Const DoneAttention As UShort = &H20

    Public Const CommandSelect As UShort = &HC1

    Public Const EnvDatabase As Byte = 1
    Public Const EnvPacketSize As Byte = 4
    Public Const EnvCollation As Byte = 7
    Public Const EnvBeginTransaction As Byte = 8
    Public Const EnvCommitTransaction As Byte = 9
    Public Const EnvRollbackTransaction As Byte = 10

    ''' <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-insensitive flags, sort id 52.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Const TypeGuid As Byte = &H24
    Private Const TypeIntN As Byte = &H26
    Private Const TypeDecimalN As Byte = &H6A
    Private Const TypeBitN As Byte = &H68
    Private Const TypeFloatN As Byte = &H6D
    Private Const TypeDateTimeN As Byte = &H6F
    Private Const TypeBigVarBinary As Byte = &HA5
    Private Const TypeNVarChar As Byte = &HE7

#End Region

    Private ReadOnly _Stream As New MemoryStream
    Private ReadOnly _Writer As New BinaryWriter(_Stream)

    Public ReadOnly Property Length As Long
        Get
            Return _Stream.Length
        End Get
    End Property

    Public Function ToArray() As Byte()
        _Writer.Flush()
        Return _Stream.ToArray()
    End Function

#Region "primitives"

    Public Sub WriteByte(value As Byte)
        _Writer.Write(value)
    End Sub

    Public Sub WriteUShort(value As Integer)
        _Writer.Write(CUShort(value))
    End Sub

    Public Sub WriteInt(value As Integer)
        _Writer.Write(value)
    End Sub

    Public Sub WriteLong(value As Long)
        _Writer.Write(value)
    End Sub

    Public Sub WriteBytes(value As Byte())
        _Writer.Write(value)
    End Sub

    ''' <summary>B_VARCHAR: a character count in one byte, then UCS-2.</summary>
    Public Sub WriteBVarChar(value As String)
        WriteByte(CByte(value.Length))
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>US_VARCHAR: a character count in two bytes, then UCS-2.</summary>
    Public Sub WriteUsVarChar(value As String)
        WriteUShort(value.Length)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>B_VARBYTE: a byte count in one byte, then the bytes.</summary>
    Public Sub WriteBVarByte(value As Byte())
        WriteByte(CByte(value.Length))
        WriteBytes(value)
    End Sub

    ''' <summary>Writes a token whose body is built by <paramref name="body"/>, behind its two-byte length.</summary>
    Private Sub WriteWithLength(token As Byte, body As Action(Of TdsTokenWriter))
        Dim inner As New TdsTokenWriter
        body(inner)
        Dim bytes As Byte() = inner.ToArray()
        WriteByte(token)
        WriteUShort(bytes.Length)
        WriteBytes(bytes)
    End Sub

#End Region

#Region "tokens"

    ''' <summary>LOGINACK: TDS 7.4, server version 15.0.2000.</summary>
    Public Sub WriteLoginAck()
        WriteWithLength(TokenLoginAck,
            Sub(w)
                w.WriteByte(1)
                w.WriteBytes({&H74, &H0, &H0, &H4})
                w.WriteBVarChar("SqlServerStandIn")
                w.WriteBytes({15, 0, &H7, &HD0})
            End Sub)
    End Sub

    ''' <summary>ENVCHANGE with text values (database, language, packet size).</summary>
    Public Sub WriteEnvChange(type As Byte, newValue As String, oldValue As String)
        WriteWithLength(TokenEnvChange,
            Sub(w)
                w.WriteByte(type)
                w.WriteBVarChar(newValue)
                w.WriteBVarChar(oldValue)
            End Sub)
    End Sub

    ''' <summary>ENVCHANGE with binary values (collation, transaction descriptors).</summary>
    Public Sub WriteEnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        WriteWithLength(TokenEnvChange,
            Sub(w)
                w.WriteByte(type)
                w.WriteBVarByte(newValue)
                w.WriteBVarByte(oldValue)
            End Sub)
    End Sub

    ''' <summary>DONE, DONEPROC or DONEINPROC.</summary>
    Public Sub WriteDone(token As Byte, status As UShort, command As UShort, rowCount As Long)
        WriteByte(token)
        WriteUShort(status)
        WriteUShort(command)
        WriteLong(rowCount)
    End Sub

    Public Sub WriteError(number As Integer, severity As Byte, message As String)
        WriteWithLength(TokenError,
            Sub(w)
                w.WriteInt(number)
                ' The state is always 1, the server name is fixed, the procedure name is empty and
                ' the line is always 1, where SQL Server reports the actual state, server,
                ' procedure and line within the batch.
                w.WriteByte(1)
                w.WriteByte(severity)
                w.WriteUsVarChar(message)
                w.WriteBVarChar("SqlServerStandIn")
                w.WriteBVarChar("")
                w.WriteInt(1)
            End Sub)
    End Sub

    Public Sub WriteReturnStatus(value As Integer)
        WriteByte(TokenReturnStatus)
        WriteInt(value)
    End Sub

    ''' <summary>COLMETADATA: every column nullable, with its TYPE_INFO and name.</summary>
    Public Sub WriteColMetadata(columns As IList(Of ResultColumn))
        WriteByte(TokenColMetadata)
        WriteUShort(columns.Count)
        For Each column As ResultColumn In columns
            WriteInt(0)
            WriteUShort(&H1)
            Select Case column.Kind
                Case SqlKind.Int, SqlKind.BigInt, SqlKind.SmallInt, SqlKind.TinyInt
                    WriteByte(TypeIntN)
                    WriteByte(IntegerSize(column.Kind))
                Case SqlKind.Bit
                    WriteByte(TypeBitN)
                    WriteByte(1)
                Case SqlKind.Float, SqlKind.Real
                    WriteByte(TypeFloatN)
                    WriteByte(If(column.Kind = SqlKind.Real, CByte(4), CByte(8)))
                Case SqlKind.Decimal
                    WriteByte(TypeDecimalN)
                    ' Decimal columns always declare 17 bytes, the size for precision 29 to 38,
                    ' and rows carry all four integers; SQL Server uses 5, 9 or 13 bytes for lower
                    ' precisions.
                    WriteByte(17)
                    WriteByte(column.Precision)
                    WriteByte(column.Scale)
                Case SqlKind.DateTime
                    WriteByte(TypeDateTimeN)
                    WriteByte(8)
                Case SqlKind.UniqueIdentifier
                    WriteByte(TypeGuid)
                    WriteByte(16)
                Case SqlKind.VarBinary
                    WriteByte(TypeBigVarBinary)
                    ' Binary columns that are not max always declare 8000 bytes, whatever their
                    ' declared size, unlike SQL Server, which sends the column's declared maximum.
                    WriteUShort(If(column.IsMax, &HFFFF, 8000))
                Case Else
                    WriteByte(TypeNVarChar)
                    ' Every kind not matched above goes out as nvarchar with a declared 8000
                    ' bytes, rather than as the column's own type and length as SQL Server sends
                    ' it.
                    WriteUShort(If(column.IsMax, &HFFFF, 8000))
                    ' Each string column carries this one fixed collation, whereas SQL Server
                    ' sends the collation of the column itself.
                    WriteBytes(Collation)
            End Select
            WriteBVarChar(column.Name)
        Next
    End Sub

    ''' <summary>ROW: the values, already converted by <see cref="ResultColumn.ConvertValue"/>.</summary>
    Public Sub WriteRow(columns As IList(Of ResultColumn), values As Object())
        WriteByte(TokenRow)
        For i As Integer = 0 To columns.Count - 1
            Dim column As ResultColumn = columns(i)
            Dim value As Object = values(i)
            Dim isNull As Boolean = IsDBNull(value)
            Select Case column.Kind
                Case SqlKind.NVarChar, SqlKind.VarBinary
                    Dim bytes As Byte() = If(isNull, Nothing,
                        If(column.Kind = SqlKind.NVarChar, Encoding.Unicode.GetBytes(CStr(value)), DirectCast(value, Byte())))
                    If column.IsMax Then
                        ' PLP: the total length, the data as one chunk, then a zero-length chunk.
                        If isNull Then
                            WriteLong(-1)
                        Else
                            WriteLong(bytes.Length)
                            If bytes.Length > 0 Then
                                WriteInt(bytes.Length)
                                WriteBytes(bytes)
                            End If
                            WriteInt(0)
                        End If
                    ElseIf isNull Then
                        WriteUShort(&HFFFF)
                    Else
                        WriteUShort(bytes.Length)
                        WriteBytes(bytes)
                    End If
                Case Else
                    If isNull Then
                        WriteByte(0)
                        Continue For
                    End If
                    Select Case column.Kind
                        Case SqlKind.Int, SqlKind.BigInt, SqlKind.SmallInt, SqlKind.TinyInt
                            Dim size As Byte = IntegerSize(column.Kind)
                            WriteByte(size)
                            WriteBytes(BitConverter.GetBytes(Convert.ToInt64(value)).Take(size).ToArray())
                        Case SqlKind.Bit
                            WriteByte(1)
                            WriteByte(If(CBool(value), CByte(1), CByte(0)))
                        Case SqlKind.Float
                            WriteByte(8)
                            _Writer.Write(CDbl(value))
                        Case SqlKind.Real
                            WriteByte(4)
                            _Writer.Write(CSng(value))
                        Case SqlKind.Decimal
                            Dim number As SqlDecimal = ToSqlDecimal(CDec(value), column)
                            WriteByte(17)
                            WriteByte(If(number.IsPositive, CByte(1), CByte(0)))
                            For Each part As Integer In number.Data
                                WriteInt(part)
                            Next
                        Case SqlKind.DateTime
                            Dim stamp As SqlDateTime = ToSqlDateTime(CDate(value))
                            WriteByte(8)
                            WriteInt(stamp.DayTicks)
                            WriteInt(stamp.TimeTicks)
                        Case SqlKind.UniqueIdentifier
                            WriteByte(16)
                            WriteBytes(DirectCast(value, Guid).ToByteArray())
                    End Select
            End Select
        Next
    End Sub

    Private Shared Function IntegerSize(kind As SqlKind) As Byte
        Select Case kind
            Case SqlKind.BigInt
                Return 8
            Case SqlKind.SmallInt
                Return 2
            Case SqlKind.TinyInt
                Return 1
            Case Else
                Return 4
        End Select
    End Function

    Private Shared Function ToSqlDecimal(value As Decimal, column As ResultColumn) As SqlDecimal
        Try
            Return SqlDecimal.ConvertToPrecScale(New SqlDecimal(value), column.Precision, column.Scale)
        Catch ex As SqlTypeException
            Throw New TSqlError(8115, 16, $"Arithmetic overflow error converting {value} to data type numeric (column '{column.Name}').")
        End Try
    End Function

    Private Shared Function ToSqlDateTime(value As Date) As SqlDateTime
        Try
            Return New SqlDateTime(value)
        Catch ex As SqlTypeException
            Throw New TSqlError(242, 16, $"The conversion of {value:o} to a datetime data type resulted in an out-of-range value.")
        End Try
    End Function

#End Region

End Class

' Stands in for Microsoft SQL Server: the SQL Server type of a result column, from SQLite's declared type or values.

''' <summary>The SQL Server types that result columns are sent as.</summary>
Friend Enum SqlKind
    Int
    BigInt
    SmallInt
    TinyInt
    Bit
    Float
    Real
    [Decimal]
    NVarChar
    DateTime
    UniqueIdentifier
    VarBinary
End Enum

''' <summary>
''' One column of a result set: its name, the SQL Server type it is sent as, and for decimal its precision and scale.
''' </summary>
Friend Class ResultColumn

    Public Property Name As String
    Public Property Kind As SqlKind
    Public Property Precision As Byte = 18
    Public Property Scale As Byte
    ''' <summary>nvarchar(max) / varbinary(max): some value is longer than 4000 characters / 8000 bytes.</summary>
    Public Property IsMax As Boolean

    ''' <summary>The column's type from the type its table declares (SQLite keeps the T-SQL name), or Nothing.</summary>
    Public Shared Function FromDeclaredType(name As String, declaredType As String) As ResultColumn
        If String.IsNullOrWhiteSpace(declaredType) Then Return Nothing
        Dim baseName As String = declaredType.Split("("c)(0).Trim().ToLowerInvariant()
        Dim sizes As Byte() = declaredType.Split("("c, ","c, ")"c).Skip(1).
            Select(Function(s) s.Trim()).Where(Function(s) s > "").Select(Function(s) CByte(Math.Min(38, Val(s)))).ToArray()
        Dim column As New ResultColumn With {.Name = name}
        Select Case baseName
            ' mediumint, like double, boolean and blob below, is no SQL Server type; here such
            ' declared types are read as the nearest SQL Server one.
            Case "int", "integer", "mediumint"
                column.Kind = SqlKind.Int
            Case "bigint"
                column.Kind = SqlKind.BigInt
            Case "smallint"
                column.Kind = SqlKind.SmallInt
            Case "tinyint"
                column.Kind = SqlKind.TinyInt
            Case "bit", "boolean"
                column.Kind = SqlKind.Bit
            Case "float", "double", "double precision"
                column.Kind = SqlKind.Float
            Case "real"
                column.Kind = SqlKind.Real
            Case "decimal", "numeric"
                column.Kind = SqlKind.Decimal
                If sizes.Length > 0 Then column.Precision = sizes(0)
                If sizes.Length > 1 Then column.Scale = sizes(1)
            ' SQL Server sends money and smallmoney columns as its money types; here they go out
            ' as decimal(19,4).
            Case "money", "smallmoney"
                column.Kind = SqlKind.Decimal
                column.Precision = 19
                column.Scale = 4
            ' SQL Server returns char, varchar and text as non-Unicode types and xml as xml; here
            ' every one of them is sent as nvarchar.
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "xml"
                column.Kind = SqlKind.NVarChar
            ' SQL Server sends date, smalldatetime and datetime2 columns as their own types; here
            ' all of them are sent as datetime.
            Case "datetime", "smalldatetime", "datetime2", "date"
                column.Kind = SqlKind.DateTime
            Case "uniqueidentifier"
                column.Kind = SqlKind.UniqueIdentifier
            Case "binary", "varbinary", "image", "blob"
                column.Kind = SqlKind.VarBinary
            Case Else
                Return Nothing
        End Select
        Return column
    End Function

    ''' <summary>The column's type from its values, for an expression that has no declared type (int when all are NULL).</summary>
    Public Shared Function FromValues(name As String, values As IEnumerable(Of Object)) As ResultColumn
        Dim column As New ResultColumn With {.Name = name, .Kind = SqlKind.Int, .Precision = 38}
        Dim first As Boolean = True
        For Each value As Object In values.Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v))
            Dim kind As SqlKind
            Select Case True
                Case TypeOf value Is Long, TypeOf value Is Integer, TypeOf value Is Short, TypeOf value Is Byte
                    Dim number As Long = Convert.ToInt64(value)
                    kind = If(number >= Integer.MinValue AndAlso number <= Integer.MaxValue, SqlKind.Int, SqlKind.BigInt)
                Case TypeOf value Is Double, TypeOf value Is Single
                    kind = SqlKind.Float
                Case TypeOf value Is Decimal
                    kind = SqlKind.Decimal
                    column.Scale = Math.Max(column.Scale, New SqlDecimal(CDec(value)).Scale)
                Case TypeOf value Is Boolean
                    kind = SqlKind.Bit
                Case TypeOf value Is Date
                    kind = SqlKind.DateTime
                Case TypeOf value Is Guid
                    kind = SqlKind.UniqueIdentifier
                Case TypeOf value Is Byte()
                    kind = SqlKind.VarBinary
                Case TypeOf value Is String AndAlso Date.TryParseExact(CStr(value), TSqlTranslator.DateTimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing)
                    ' Text as the stand-in stores dates: GETDATE(), MAX of a datetime column ...
                    kind = SqlKind.DateTime
                Case Else
                    kind = SqlKind.NVarChar
            End Select
            If first Then
                column.Kind = kind
            ElseIf kind <> column.Kind Then
                Dim pair As New HashSet(Of SqlKind) From {kind, column.Kind}
                If pair.SetEquals({SqlKind.Int, SqlKind.BigInt}) Then
                    column.Kind = SqlKind.BigInt
                ElseIf pair.IsSubsetOf({SqlKind.Int, SqlKind.BigInt, SqlKind.Float}) Then
                    column.Kind = SqlKind.Float
                Else
                    column.Kind = SqlKind.NVarChar
                End If
            End If
            first = False
        Next
        Return column
    End Function

    ''' <summary>A value as this column's type sends it; DBNull stays DBNull. A value that does not convert is error 245.</summary>
    Public Function ConvertValue(value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
        Try
            Select Case Kind
                Case SqlKind.Int
                    Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
                Case SqlKind.BigInt
                    Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
                Case SqlKind.SmallInt
                    Return Convert.ToInt16(value, CultureInfo.InvariantCulture)
                Case SqlKind.TinyInt
                    Return Convert.ToByte(value, CultureInfo.InvariantCulture)
                Case SqlKind.Bit
                    If TypeOf value Is String Then Return CStr(value) = "1" OrElse CStr(value).Equals("true", StringComparison.OrdinalIgnoreCase)
                    Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
                ' SQL Server's real is a 4-byte float; here a real value is converted to Double,
                ' the same as float.
                Case SqlKind.Float, SqlKind.Real
                    Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Case SqlKind.Decimal
                    Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                Case SqlKind.DateTime
                    If TypeOf value Is String Then Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
                    Return CDate(value)
                Case SqlKind.UniqueIdentifier
                    If TypeOf value Is Byte() Then Return New Guid(DirectCast(value, Byte()))
                    If TypeOf value Is String Then Return Guid.Parse(CStr(value))
                    Return DirectCast(value, Guid)
                Case SqlKind.VarBinary
                    If TypeOf value Is String Then Return Encoding.UTF8.GetBytes(CStr(value))
                    If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToByteArray()
                    Return DirectCast(value, Byte())
                Case Else
                    If TypeOf value Is Date Then Return CDate(value).ToString(TSqlTranslator.DateTimeFormat, CultureInfo.InvariantCulture)
                    If TypeOf value Is Byte() Then Return "0x" & BitConverter.ToString(DirectCast(value, Byte())).Replace("-", "")
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Throw New TSqlError(245, 16, $"Conversion failed when converting the value '{value}' to data type {Kind.ToString().ToLowerInvariant()} (column '{Name}').")
        End Try
    End Function

End Class

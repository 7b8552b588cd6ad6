' Stands in for Microsoft SQL Server: an error as the server reports it (number, severity, message).

''' <summary>
''' An error that goes back to the client as an ERROR token; a severity of 11 or more makes SqlClient raise SqlException.
''' </summary>
Friend Class TSqlError
    Inherits Exception

    Public ReadOnly Property Number As Integer
    Public ReadOnly Property Severity As Byte

    Public Sub New(number As Integer, severity As Byte, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub

    ''' <summary>The error SQL Server gives for the same fault as SQLite's exception.</summary>
    Public Shared Function FromSqlite(ex As SqliteException) As TSqlError
        ' Mono.Data.Sqlite puts a general caption on the first line and SQLite's own text on the last.
        Dim lines As String() = ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim text As String = lines(lines.Length - 1)
        If text.Contains("syntax error") OrElse text.Contains("incomplete input") Then Return New TSqlError(102, 15, "Incorrect syntax: " & text)
        If text.StartsWith("no such table") Then Return New TSqlError(208, 16, "Invalid object name: " & text)
        If text.StartsWith("no such column") Then Return New TSqlError(207, 16, "Invalid column name: " & text)
        If text.StartsWith("UNIQUE") Then Return New TSqlError(2627, 14, "Violation of UNIQUE KEY constraint: " & text)
        If text.StartsWith("NOT NULL") Then Return New TSqlError(515, 16, "Cannot insert the value NULL: " & text)
        If text.StartsWith("FOREIGN KEY") Then Return New TSqlError(547, 16, "The statement conflicted with a FOREIGN KEY constraint: " & text)
        If text.Contains("already exists") Then Return New TSqlError(2714, 16, "There is already an object with that name: " & text)
        If text.StartsWith("Insufficient parameters") Then Return New TSqlError(137, 15, "Must declare the scalar variable: " & text)
        Return New TSqlError(50000, 16, text)
    End Function

End Class

' Stands in for Microsoft SQL Server: one client's session (database, transaction, SET NOCOUNT), run on SQLite.

''' <summary>
''' Runs the statements of one client on a SQLite connection to its current database. The server-level statements
''' (USE, CREATE/DROP DATABASE, BEGIN/COMMIT/ROLLBACK TRAN, SET) are handled here; the rest go to SQLite after
''' <see cref="TSqlTranslator"/> has rewritten them.
''' </summary>
Friend Class TSqlSession

    Private Shared _NextTransactionId As Long
    Private ReadOnly _Catalogue As Catalogue
    Private _Connection As SqliteConnection
    Private _TranCount As Integer
    Private _TransactionId As Long
    Private _NoCount As Boolean

    ''' <summary>The session's current database.</summary>
    Public ReadOnly Property Database As String
    ''' <summary>The database the login opened, which a connection reset goes back to.</summary>
    Public ReadOnly Property LoginDatabase As String

    Public Sub New(catalogue As Catalogue)
        _Catalogue = catalogue
    End Sub

#Region "session"

    ''' <summary>Opens the database the login names (master when it names none); error 4060 when there is no such database.</summary>
    Public Sub Login(databaseName As String)
        Dim name As String = If(String.IsNullOrEmpty(databaseName), "master", databaseName)
        Dim found As String = _Catalogue.FindDatabase(name)
        If found Is Nothing Then Throw New TSqlError(4060, 11, $"Cannot open database ""{name}"" requested by the login. The login failed.")
        Open(found)
        _LoginDatabase = found
    End Sub

    ''' <summary>The reset SqlClient asks for when it takes a connection from its pool.</summary>
    Public Sub Reset(keepTransaction As Boolean)
        If Not keepTransaction AndAlso _TranCount > 0 Then
            Execute(_Connection, "ROLLBACK")
            _TranCount = 0
        End If
        _NoCount = False
        If Not String.Equals(_Database, _LoginDatabase) AndAlso _Catalogue.FindDatabase(_LoginDatabase) IsNot Nothing Then Open(_LoginDatabase)
    End Sub

    Public Sub Close()
        _Connection?.Dispose()
    End Sub

    Private Sub Open(name As String)
        Dim connection As New SqliteConnection($"Data Source={_Catalogue.FileOf(name)};Version=3;Default Timeout=30")
        connection.Open()
        Execute(connection, "PRAGMA foreign_keys = ON")
        _Connection?.Dispose()
        _Connection = connection
        _Database = name
    End Sub

    Private Sub UseDatabase(name As String, writer As TdsTokenWriter)
        Dim found As String = _Catalogue.FindDatabase(name)
        If found Is Nothing Then Throw New TSqlError(911, 16, $"Database '{name}' does not exist. Make sure that the name is entered correctly.")
        If _TranCount > 0 Then Throw New TSqlError(50000, 16, "The stand-in cannot change the database inside a transaction.")
        Dim previous As String = _Database
        Open(found)
        writer.WriteEnvChange(TdsTokenWriter.EnvDatabase, found, previous)
    End Sub

    Private Shared Sub Execute(connection As SqliteConnection, sql As String)
        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "transactions"

    ''' <summary>BEGIN TRAN (or SqlConnection.BeginTransaction): the outermost one begins SQLite's transaction.</summary>
    Public Sub BeginTransaction(writer As TdsTokenWriter)
        If _TranCount = 0 Then
            Execute(_Connection, "BEGIN")
            _TransactionId = Threading.Interlocked.Increment(_NextTransactionId)
            writer.WriteEnvChange(TdsTokenWriter.EnvBeginTransaction, BitConverter.GetBytes(_TransactionId), {})
        End If
        _TranCount += 1
    End Sub

    ''' <summary>COMMIT: the outermost one commits SQLite's transaction.</summary>
    Public Sub CommitTransaction(writer As TdsTokenWriter)
        If _TranCount = 0 Then Throw New TSqlError(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        _TranCount -= 1
        If _TranCount = 0 Then
            Execute(_Connection, "COMMIT")
            writer.WriteEnvChange(TdsTokenWriter.EnvCommitTransaction, {}, BitConverter.GetBytes(_TransactionId))
        End If
    End Sub

    ''' <summary>ROLLBACK: undoes the whole transaction, however deeply nested.</summary>
    Public Sub RollbackTransaction(writer As TdsTokenWriter)
        If _TranCount = 0 Then Throw New TSqlError(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        _TranCount = 0
        Execute(_Connection, "ROLLBACK")
        writer.WriteEnvChange(TdsTokenWriter.EnvRollbackTransaction, {}, BitConverter.GetBytes(_TransactionId))
    End Sub

#End Region

#Region "statements"

    ''' <summary>
    ''' Runs the statements of a batch (or of sp_executesql), each followed by DONE (DONEINPROC inside an RPC).
    ''' It stops at the first error, which it writes as ERROR and a DONE with the error flag, and then returns False.
    ''' </summary>
    Public Function ExecuteBatch(sql As String, parameters As IList(Of KeyValuePair(Of String, Object)),
                                 writer As TdsTokenWriter, inProc As Boolean) As Boolean
        Dim statements = TSqlTranslator.SplitStatements(sql)
        Dim doneToken As Byte = If(inProc, TdsTokenWriter.TokenDoneInProc, TdsTokenWriter.TokenDone)
        For index As Integer = 0 To statements.Count - 1
            Dim more As UShort = If(inProc OrElse index < statements.Count - 1, TdsTokenWriter.DoneMore, 0US)
            Try
                ' A statement's tokens reach the reply only when it has run to the end.
                Dim part As New TdsTokenWriter
                Dim rowCount As Long = -1
                Dim command As UShort = 0
                ExecuteStatement(statements(index), parameters, part, rowCount, command)
                writer.WriteBytes(part.ToArray())
                Dim counted As UShort = If(rowCount >= 0 AndAlso Not _NoCount, TdsTokenWriter.DoneCount, 0US)
                writer.WriteDone(doneToken, more Or counted, command, Math.Max(rowCount, 0))
            Catch ex As Exception
                Dim failure As TSqlError = ToTSqlError(ex)
                writer.WriteError(failure.Number, failure.Severity, failure.Message)
                writer.WriteDone(doneToken, TdsTokenWriter.DoneError Or If(inProc, TdsTokenWriter.DoneMore, 0US), 0, 0)
                Return False
            End Try
        Next
        If statements.Count = 0 AndAlso Not inProc Then writer.WriteDone(TdsTokenWriter.TokenDone, 0, 0, 0)
        Return True
    End Function

    Public Shared Function ToTSqlError(ex As Exception) As TSqlError
        If TypeOf ex Is TSqlError Then Return DirectCast(ex, TSqlError)
        If TypeOf ex Is SqliteException Then Return TSqlError.FromSqlite(DirectCast(ex, SqliteException))
        Return New TSqlError(50000, 16, ex.Message)
    End Function

    ''' <summary>Runs one statement. <paramref name="rowCount"/> stays -1 where SQL Server gives no count.</summary>
    Private Sub ExecuteStatement(statement As List(Of TSqlTranslator.Token), parameters As IList(Of KeyValuePair(Of String, Object)),
                                 writer As TdsTokenWriter, ByRef rowCount As Long, ByRef command As UShort)
        Dim words = TSqlTranslator.Significant(statement)
        Dim first As String = words(0).Text.ToUpperInvariant()
        Dim second As String = If(words.Count > 1, words(1).Text.ToUpperInvariant(), "")
        Select Case True
            Case first = "USE" AndAlso words.Count = 2
                UseDatabase(words(1).Name, writer)
                Return
            Case first = "CREATE" AndAlso second = "DATABASE" AndAlso words.Count = 3
                _Catalogue.CreateDatabase(words(2).Name)
                Return
            Case first = "DROP" AndAlso second = "DATABASE" AndAlso words.Count = 3
                If String.Equals(words(2).Name, _Database, StringComparison.OrdinalIgnoreCase) Then
                    Throw New TSqlError(3702, 16, $"Cannot drop database ""{_Database}"" because it is currently in use.")
                End If
                _Catalogue.DropDatabase(words(2).Name)
                Return
            Case first = "BEGIN" AndAlso (second = "TRAN" OrElse second = "TRANSACTION")
                BeginTransaction(writer)
                Return
            Case first = "COMMIT"
                CommitTransaction(writer)
                Return
            Case first = "ROLLBACK"
                RollbackTransaction(writer)
                Return
            Case first = "SET"
                ' SET NOCOUNT is kept; the other SET options leave SQLite's behaviour as it is.
                If second = "NOCOUNT" AndAlso words.Count > 2 Then _NoCount = words(2).IsWord("ON")
                Return
        End Select

        Dim sql As String = TSqlTranslator.Translate(statement, _Database)
        If sql.Contains(TSqlTranslator.DatabasesTable) Then FillDatabasesTable()
        Using sqliteCommand As SqliteCommand = _Connection.CreateCommand()
            sqliteCommand.CommandText = sql
            For Each parameter In parameters
                sqliteCommand.Parameters.Add(New SqliteParameter(parameter.Key, ToSqliteValue(parameter.Value)))
            Next
            Using reader As SqliteDataReader = sqliteCommand.ExecuteReader()
                If reader.FieldCount > 0 Then
                    rowCount = WriteResultSet(reader, writer)
                    command = TdsTokenWriter.CommandSelect
                Else
                    Select Case first
                        Case "INSERT"
                            command = &HC3
                        Case "DELETE"
                            command = &HC4
                        Case "UPDATE"
                            command = &HC5
                        Case Else
                            Return
                    End Select
                    rowCount = reader.RecordsAffected
                End If
            End Using
        End Using
    End Sub

    ''' <summary>A parameter's value as SQLite stores it: dates as sortable text, bits as 0/1.</summary>
    Private Shared Function ToSqliteValue(value As Object) As Object
        If TypeOf value Is Date Then Return CDate(value).ToString(TSqlTranslator.DateTimeFormat, CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        Return value
    End Function

    ''' <summary>Reads the whole result, works out each column's SQL Server type, and writes COLMETADATA and the ROWs.</summary>
    Private Shared Function WriteResultSet(reader As SqliteDataReader, writer As TdsTokenWriter) As Long
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            For i As Integer = 0 To reader.FieldCount - 1
                Try
                    values(i) = reader.GetValue(i)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                    Throw New TSqlError(241, 16, $"Conversion failed when reading column '{reader.GetName(i)}' as {reader.GetDataTypeName(i)}.")
                End Try
            Next
            rows.Add(values)
        End While

        Dim columns As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim index As Integer = i
            columns.Add(If(ResultColumn.FromDeclaredType(reader.GetName(i), reader.GetDataTypeName(i)),
                           ResultColumn.FromValues(reader.GetName(i), rows.Select(Function(r) r(index)))))
        Next
        For Each row As Object() In rows
            For i As Integer = 0 To columns.Count - 1
                row(i) = columns(i).ConvertValue(row(i))
            Next
        Next
        For i As Integer = 0 To columns.Count - 1
            Dim index As Integer = i
            columns(i).IsMax = rows.Any(Function(r) (TypeOf r(index) Is String AndAlso CStr(r(index)).Length > 4000) OrElse
                                                    (TypeOf r(index) Is Byte() AndAlso DirectCast(r(index), Byte()).Length > 8000))
        Next

        writer.WriteColMetadata(columns)
        For Each row As Object() In rows
            writer.WriteRow(columns, row)
        Next
        Return rows.Count
    End Function

    ''' <summary>Fills the temporary table that stands for sys.databases (name, database_id) from the catalogue.</summary>
    Private Sub FillDatabasesTable()
        Execute(_Connection, "CREATE TEMP TABLE IF NOT EXISTS sys_databases (name nvarchar(128), database_id int)")
        Execute(_Connection, "DELETE FROM " & TSqlTranslator.DatabasesTable)
        For Each entry In _Catalogue.ListDatabases()
            Using command As SqliteCommand = _Connection.CreateCommand()
                command.CommandText = "INSERT INTO " & TSqlTranslator.DatabasesTable & " (name, database_id) VALUES (@name, @id)"
                command.Parameters.Add(New SqliteParameter("@name", entry.Key))
                command.Parameters.Add(New SqliteParameter("@id", entry.Value))
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

#End Region

End Class

Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

''' <summary>
''' Helpers for the databases of a SQL Server.
''' </summary>
Public Module DatabaseFn

    ''' <summary>
    ''' The server's connection string with the database as its Initial Catalog.
    ''' </summary>
    Public Function GetDatabaseConnectionString(connectionString As String, databaseName As String) As String
        Return New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = databaseName}.ConnectionString
    End Function

    Public Function CheckDatabaseExists(connectionString As String, databaseName As String, silent As Boolean) As Boolean
        EnterMethod2(CommonShared.DebugMode, databaseName)
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", connection)
                    command.Parameters.AddWithValue("@name", databaseName)
                    Dim result As Boolean = CInt(command.ExecuteScalar()) > 0
                    ExitMethod2(CommonShared.DebugMode, result.ToString())
                    Return result
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError($"checking database '{databaseName}' exists", ex, silent)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The value of the named column as T; defaultValue when it is NULL.
    ''' </summary>
    <Extension>
    Public Function SafeItem(Of T)(reader As IDataRecord, name As String, defaultValue As T) As T
        Dim value As Object = reader(name)
        Return If(IsDBNull(value), defaultValue, CType(value, T))
    End Function

    ''' <summary>
    ''' Runs the command's query, trying again up to retries times, delayMs apart, while the
    ''' server refuses it. Nothing, with the last error in the log, when every try fails.
    ''' </summary>
    Public Async Function ExecuteReaderRetryAsync(command As SqlCommand, retries As Integer, delayMs As Integer) As Task(Of SqlDataReader)
        Dim lastError As SqlException = Nothing
        For attempt As Integer = 0 To retries
            If attempt > 0 Then Await Task.Delay(delayMs)
            Try
                Return Await command.ExecuteReaderAsync()
            Catch ex As SqlException
                lastError = ex
            End Try
        Next
        ReportError($"running a query ({retries + 1} tries)", lastError, True)
        Return Nothing
    End Function

End Module

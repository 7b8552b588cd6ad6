Imports System.Data.SqlClient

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

End Module

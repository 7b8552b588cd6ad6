Imports System.Data.SqlClient

''' <summary>
''' The databases of a SQL Server: listing them and creating a new one with the schema
''' (MyriadDatabase.sql, built in) that the Myriad programs read and write.
''' </summary>
Public NotInheritable Class Databases

    ''' <summary>
    ''' The databases on the server whose type (in their [DatabaseInfo] table) shares a flag with
    ''' typeMask. Databases without that table are not Myriad databases and are left out. A
    ''' timeoutSeconds above 0 replaces the connection string's connect timeout. Returns Nothing
    ''' when the server can't be read.
    ''' </summary>
    Public Shared Function ReadAllDatabaseDescriptions(connectionString As String, typeMask As DatabaseDescription.DatabaseTypeEnum, timeoutSeconds As Integer, silent As Boolean) As List(Of DatabaseDescription)
        EnterMethod2(CommonShared.DebugMode)
        Dim result As New List(Of DatabaseDescription)
        Try
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            If timeoutSeconds > 0 Then builder.ConnectTimeout = timeoutSeconds
            Dim names As New List(Of String)
            Using connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
                Using command As New SqlCommand("SELECT [name] FROM sys.databases ORDER BY [name]", connection)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            names.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
            For Each name As String In names
                Dim databaseType As DatabaseDescription.DatabaseTypeEnum = ReadDatabaseType(GetDatabaseConnectionString(builder.ConnectionString, name))
                If (databaseType And typeMask) <> 0 Then result.Add(New DatabaseDescription With {.DBName = name, .DatabaseType = databaseType})
            Next
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError("reading the databases", ex, silent)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return Nothing
        End Try
        ExitMethod2(CommonShared.DebugMode, $"{result.Count} found")
        Return result
    End Function

    ''' <summary>
    ''' 0 when the database has no [DatabaseInfo] table.
    ''' </summary>
    Private Shared Function ReadDatabaseType(databaseConnectionString As String) As DatabaseDescription.DatabaseTypeEnum
        Try
            Using connection As New SqlConnection(databaseConnectionString)
                connection.Open()
                Using command As New SqlCommand("SELECT [DatabaseType] FROM [DatabaseInfo]", connection)
                    Return CType(CInt(command.ExecuteScalar()), DatabaseDescription.DatabaseTypeEnum)
                End Using
            End Using
        Catch ex As SqlException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Creates the database and its tables, and records its type.
    ''' </summary>
    Public Shared Function CreateDatabase(connectionString As String, databaseName As String, databaseType As DatabaseDescription.DatabaseTypeEnum, silent As Boolean) As Boolean
        EnterMethod2(CommonShared.DebugMode, databaseName)
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand($"CREATE DATABASE [{databaseName.Replace("]", "]]")}]", connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Dim script As String
            Using reader As New IO.StreamReader(GetType(Databases).Assembly.GetManifestResourceStream("MyriadDatabase.sql"))
                script = reader.ReadToEnd()
            End Using
            Using connection As New SqlConnection(GetDatabaseConnectionString(connectionString, databaseName))
                connection.Open()
                For Each statement As String In Text.RegularExpressions.Regex.Split(script, "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline).Where(Function(s) s.Trim() > "")
                    Using command As New SqlCommand(statement, connection)
                        command.ExecuteNonQuery()
                    End Using
                Next
                Using command As New SqlCommand("INSERT INTO [DatabaseInfo] ([DatabaseType]) VALUES (@DatabaseType)", connection)
                    command.Parameters.AddWithValue("@DatabaseType", CInt(databaseType))
                    command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError($"creating database '{databaseName}'", ex, silent)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return False
        End Try
        ExitMethod2(CommonShared.DebugMode, "created")
        Return True
    End Function

End Class

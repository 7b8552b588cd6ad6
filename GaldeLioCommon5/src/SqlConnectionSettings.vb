Imports System.Data.SqlClient

''' <summary>
''' How to reach the SQL Server that holds the databases.
''' </summary>
Public Class SqlConnectionSettings

    ''' <summary>
    ''' Simple: the server is reached with the Windows sign-in (integrated security). Advanced:
    ''' with the sign-in the connection string holds.
    ''' </summary>
    Public Enum SettingsModeEnum
        Simple
        Advanced
    End Enum

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' A SqlClient connection string without a database (Initial Catalog): the database is
    ''' chosen when it is opened.
    ''' </summary>
    Public Property ConnectionString As String

    Public Property SettingsMode As SettingsModeEnum = SettingsModeEnum.Advanced

    ''' <summary>
    ''' The server (and instance), the connection string's Data Source.
    ''' </summary>
    Public Property ServerNameInstance As String
        Get
            Return New SqlConnectionStringBuilder(ConnectionString).DataSource
        End Get
        Set(value As String)
            ConnectionString = New SqlConnectionStringBuilder(ConnectionString) With {.DataSource = value}.ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' The server, as shown to the user.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Return ServerNameInstance
        End Get
    End Property

    ''' <summary>
    ''' Brings the connection string into line with the settings mode.
    ''' </summary>
    Public Sub UpdateConnectionString()
        If SettingsMode = SettingsModeEnum.Simple Then
            ConnectionString = New SqlConnectionStringBuilder(ConnectionString) With {.IntegratedSecurity = True}.ConnectionString
        End If
    End Sub

    ''' <summary>
    ''' True when the server can be reached within timeoutSeconds; otherwise it is reported.
    ''' </summary>
    Public Function TestServerConnection(timeoutSeconds As Integer, silent As Boolean) As Boolean
        Return TestServerConnectionAsync(timeoutSeconds, silent).GetAwaiter().GetResult()
    End Function

    Public Async Function TestServerConnectionAsync(timeoutSeconds As Integer, silent As Boolean) As Task(Of Boolean)
        EnterMethod2(CommonShared.DebugMode, Description)
        Try
            Using connection As New SqlConnection(New SqlConnectionStringBuilder(ConnectionString) With {.ConnectTimeout = timeoutSeconds}.ConnectionString)
                Await connection.OpenAsync().ConfigureAwait(False)
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
            ReportError($"connecting to the SQL Server '{Description}'", ex, silent)
            ExitMethod2(CommonShared.DebugMode, "failed")
            Return False
        End Try
        ExitMethod2(CommonShared.DebugMode, "connected")
        Return True
    End Function

    ''' <summary>
    ''' An open connection to the database, or Nothing (reported) when it can't be opened.
    ''' </summary>
    Public Function GetDatabaseConnection(databaseName As String, silent As Boolean) As SqlConnection
        Return GetDatabaseConnectionAsync(databaseName, silent).GetAwaiter().GetResult()
    End Function

    Public Async Function GetDatabaseConnectionAsync(databaseName As String, silent As Boolean) As Task(Of SqlConnection)
        Dim connection As New SqlConnection(GetDatabaseConnectionString(ConnectionString, databaseName))
        Try
            Await connection.OpenAsync().ConfigureAwait(False)
            Return connection
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            connection.Dispose()
            ReportError($"opening the database '{databaseName}'", ex, silent)
            Return Nothing
        End Try
    End Function

End Class

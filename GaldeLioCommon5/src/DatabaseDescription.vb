Imports System.Data.SqlClient

''' <summary>
''' A database on the SQL Server, as <see cref="Databases.ReadAllDatabaseDescriptions"/> lists it.
''' </summary>
Public Class DatabaseDescription

    ''' <summary>
    ''' What a database holds, kept in its [DatabaseInfo] table. A Myriad database holds both
    ''' media and radio logs; a Playout4 one is a Myriad Playout 4 database to import from.
    ''' </summary>
    <Flags>
    Public Enum DatabaseTypeEnum
        Media = 1
        Radio = 2
        Myriad = Media Or Radio
        Playout4 = 4
    End Enum

    Public Property DBName As String
    Public Property DatabaseType As DatabaseTypeEnum

    ''' <summary>
    ''' The database as shown to the user.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Return DBName
        End Get
    End Property

    ''' <summary>
    ''' The description of the connection's database, read from its [DatabaseInfo] table (within
    ''' the transaction, when one is given); Nothing (reported) when it can't be read.
    ''' </summary>
    Public Shared Function ReadFromDatabase(connection As SqlConnection, transaction As SqlTransaction, silent As Boolean) As List(Of DatabaseDescription)
        Try
            Using command As New SqlCommand("SELECT [DatabaseType] FROM [DatabaseInfo]", connection, transaction)
                Using reader As SqlDataReader = command.ExecuteReader()
                    Dim result As New List(Of DatabaseDescription)
                    While reader.Read()
                        result.Add(New DatabaseDescription With {.DBName = connection.Database, .DatabaseType = CType(reader.GetInt32(0), DatabaseTypeEnum)})
                    End While
                    Return result
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the description of database '{connection?.Database}'", ex, silent)
            Return Nothing
        End Try
    End Function

End Class

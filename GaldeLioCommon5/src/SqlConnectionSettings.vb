''' <summary>
''' How to reach the SQL Server that holds the databases.
''' </summary>
Public Class SqlConnectionSettings

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' A SqlClient connection string without a database (Initial Catalog): the database is
    ''' chosen when it is opened.
    ''' </summary>
    Public Property ConnectionString As String

End Class

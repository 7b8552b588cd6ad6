''' <summary>
''' A database on the SQL Server, as <see cref="Databases.ReadAllDatabaseDescriptions"/> lists it.
''' </summary>
Public Class DatabaseDescription

    ''' <summary>
    ''' What a database holds, kept in its [DatabaseInfo] table. A Myriad database holds both
    ''' media and radio logs.
    ''' </summary>
    <Flags>
    Public Enum DatabaseTypeEnum
        Media = 1
        Radio = 2
        Myriad = Media Or Radio
    End Enum

    Public Property DBName As String
    Public Property DatabaseType As DatabaseTypeEnum

End Class

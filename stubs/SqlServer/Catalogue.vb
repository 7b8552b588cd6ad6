' Stands in for Microsoft SQL Server: the server's list of databases, one SQLite file each in the data folder.

''' <summary>
''' The databases of the server: <c>&lt;name&gt;.sqlite</c> files in the data folder. Names are matched without
''' regard to case, as SQL Server does. The system databases (master, tempdb, model, msdb) always exist and
''' get their file when first used.
''' </summary>
Friend Class Catalogue

    Private Const FileExtension As String = ".sqlite"
    Private Shared ReadOnly SystemDatabases As String() = {"master", "tempdb", "model", "msdb"}
    Private ReadOnly _Lock As New Object

    Public ReadOnly Property Folder As String

    Public Sub New(folder As String)
        Me.Folder = folder
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>Every database with its database_id: the system ones 1 to 4, then the others by name from 5.</summary>
    Public Function ListDatabases() As List(Of KeyValuePair(Of String, Integer))
        Dim list As New List(Of KeyValuePair(Of String, Integer))
        For i As Integer = 0 To SystemDatabases.Length - 1
            list.Add(New KeyValuePair(Of String, Integer)(SystemDatabases(i), i + 1))
        Next
        SyncLock _Lock
            Dim names = Directory.GetFiles(Folder, "*" & FileExtension).
                Select(Function(f) Path.GetFileNameWithoutExtension(f)).
                Where(Function(n) Not IsSystemDatabase(n)).
                OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
            For Each name As String In names
                list.Add(New KeyValuePair(Of String, Integer)(name, list.Count + 1))
            Next
        End SyncLock
        Return list
    End Function

    ''' <summary>The name as the catalogue holds it, or Nothing when there is no such database.</summary>
    Public Function FindDatabase(name As String) As String
        Return ListDatabases().Select(Function(d) d.Key).FirstOrDefault(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The SQLite file of a database that exists (see <see cref="FindDatabase"/>).</summary>
    Public Function FileOf(name As String) As String
        Return Path.Combine(Folder, name & FileExtension)
    End Function

    ''' <summary>CREATE DATABASE: an empty SQLite file.</summary>
    Public Sub CreateDatabase(name As String)
        If String.IsNullOrWhiteSpace(name) OrElse name.Length > 128 OrElse
           name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.IndexOfAny({"/"c, "\"c, ":"c}) >= 0 Then
            Throw New TSqlError(1038, 15, $"The database name '{name}' is not valid.")
        End If
        SyncLock _Lock
            If FindDatabase(name) IsNot Nothing Then
                Throw New TSqlError(1801, 16, $"Database '{name}' already exists. Choose a different database name.")
            End If
            File.Create(FileOf(name)).Dispose()
        End SyncLock
    End Sub

    ''' <summary>DROP DATABASE: deletes the database's file.</summary>
    Public Sub DropDatabase(name As String)
        SyncLock _Lock
            Dim found As String = FindDatabase(name)
            If found Is Nothing Then
                Throw New TSqlError(3701, 11, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.")
            End If
            If IsSystemDatabase(found) Then
                Throw New TSqlError(3708, 16, $"Cannot drop the database '{found}' because it is a system database.")
            End If
            For Each suffix As String In {"", "-journal", "-wal", "-shm"}
                File.Delete(FileOf(found) & suffix)
            Next
        End SyncLock
    End Sub

    Private Shared Function IsSystemDatabase(name As String) As Boolean
        Return SystemDatabases.Contains(name, StringComparer.OrdinalIgnoreCase)
    End Function

End Class

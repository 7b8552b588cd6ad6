Imports System.Data.SqlTypes

''' <summary>
''' The SQL Server stand-in through Mono's own SqlClient (SqlConnection, SqlCommand, SqlDataReader, SqlParameter),
''' over TDS on loopback.
''' </summary>
Public Class SqlServerStandInTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly _Server As StandInServer

    Public Sub New(server As StandInServer)
        _Server = server
    End Sub

    ''' <summary>A new database on the stand-in, and an open connection to it.</summary>
    Private Function CreateDatabase(name As String) As SqlConnection
        Using master As New SqlConnection(_Server.ConnectionString())
            master.Open()
            Using command As New SqlCommand($"CREATE DATABASE [{name}]", master)
                command.ExecuteNonQuery()
            End Using
        End Using
        Dim connection As New SqlConnection(_Server.ConnectionString(name))
        connection.Open()
        Return connection
    End Function

    Private Shared Function Scalar(connection As SqlConnection, sql As String) As Object
        Using command As New SqlCommand(sql, connection)
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NonQuery(connection As SqlConnection, sql As String) As Integer
        Using command As New SqlCommand(sql, connection)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    <Fact>
    Public Sub CreatesTableAndReadsBackTypedParameterValues()
        Using connection As SqlConnection = CreateDatabase("Types")
            NonQuery(connection, "CREATE TABLE [dbo].[Item] ([Id] int IDENTITY(1,1) NOT NULL, [Big] bigint NULL, [Flag] bit NULL, " &
                     "[Ratio] float NULL, [Title] nvarchar(max) NULL, [Stamp] datetime NULL, [Key] uniqueidentifier NULL, " &
                     "[Data] varbinary(max) NULL, CONSTRAINT [PK_Item] PRIMARY KEY CLUSTERED ([Id] ASC)) ON [PRIMARY]")

            Dim stamp As New Date(2024, 3, 5, 14, 30, 15, 123)
            Dim key As Guid = Guid.NewGuid()
            Dim title As New String("é"c, 5000)
            Dim data As Byte() = Enumerable.Range(0, 9000).Select(Function(i) CByte(i Mod 251)).ToArray()
            Dim insert As String = "INSERT INTO [Item] ([Big],[Flag],[Ratio],[Title],[Stamp],[Key],[Data]) " &
                                   "VALUES (@Big,@Flag,@Ratio,@Title,@Stamp,@Key,@Data); SELECT SCOPE_IDENTITY()"
            Dim ids As New List(Of Integer)
            For Each row As Object() In {New Object() {5000000000L, True, 0.25, title, stamp, key, data},
                                         New Object() {DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}}
                Using command As New SqlCommand(insert, connection)
                    command.Parameters.Add("@Big", SqlDbType.BigInt).Value = row(0)
                    command.Parameters.Add("@Flag", SqlDbType.Bit).Value = row(1)
                    command.Parameters.Add("@Ratio", SqlDbType.Float).Value = row(2)
                    command.Parameters.Add("@Title", SqlDbType.NVarChar, -1).Value = row(3)
                    command.Parameters.Add("@Stamp", SqlDbType.DateTime).Value = row(4)
                    command.Parameters.Add("@Key", SqlDbType.UniqueIdentifier).Value = row(5)
                    command.Parameters.Add("@Data", SqlDbType.VarBinary, -1).Value = row(6)
                    ids.Add(CInt(command.ExecuteScalar()))
                End Using
            Next
            Assert.Equal({1, 2}, ids)

            Using command As New SqlCommand("SELECT [Id],[Big],[Flag],[Ratio],[Title],[Stamp],[Key],[Data] FROM [Item] ORDER BY [Id]", connection)
                Using reader As SqlDataReader = command.ExecuteReader()
                    Assert.Equal({GetType(Integer), GetType(Long), GetType(Boolean), GetType(Double), GetType(String), GetType(Date), GetType(Guid), GetType(Byte())},
                                 Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetFieldType(i)))
                    Assert.True(reader.Read())
                    Assert.Equal(1, reader.GetInt32(0))
                    Assert.Equal(5000000000L, reader.GetInt64(1))
                    Assert.True(reader.GetBoolean(2))
                    Assert.Equal(0.25, reader.GetDouble(3))
                    Assert.Equal(title, reader.GetString(4))
                    Assert.Equal(New SqlDateTime(stamp).Value, reader.GetDateTime(5))
                    Assert.Equal(key, reader.GetGuid(6))
                    Assert.Equal(data, DirectCast(reader(7), Byte()))
                    Assert.True(reader.Read())
                    Assert.Equal(2, reader.GetInt32(0))
                    Assert.All(Enumerable.Range(1, 7), Sub(i) Assert.True(reader.IsDBNull(i)))
                    Assert.False(reader.Read())
                End Using
            End Using

            ' The rows a SELECT returns are no rows affected.
            Assert.Equal(2, NonQuery(connection, "UPDATE [Item] SET [Flag] = 0; SELECT [Id] FROM [Item]"))
            Using command As New SqlCommand("SELECT COUNT(*) FROM [Item] WHERE [Key] = @Key AND [Stamp] = @Stamp", connection)
                command.Parameters.AddWithValue("@Key", key)
                command.Parameters.AddWithValue("@Stamp", stamp)
                Assert.Equal(1, command.ExecuteScalar())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsArriveAsSqlExceptionAndTheConnectionGoesOn()
        Using connection As SqlConnection = CreateDatabase("Errors")
            Dim syntax = Assert.Throws(Of SqlException)(Sub() NonQuery(connection, "SELEC 1"))
            Assert.Equal(102, syntax.Number)

            Using command As New SqlCommand("SELECT [Name] FROM [Missing] WHERE [Id] = @Id", connection)
                command.Parameters.AddWithValue("@Id", 1)
                Assert.Equal(208, Assert.Throws(Of SqlException)(Sub() command.ExecuteScalar()).Number)
            End Using

            ' A failed statement ends its batch; the next batch on the same connection runs.
            Assert.Throws(Of SqlException)(Sub() NonQuery(connection, "CREATE TABLE [T] ([A] int); INSERT INTO [Nope] VALUES (1); DROP TABLE [T]"))
            Assert.Equal(0, Scalar(connection, "SELECT COUNT(*) FROM [T]"))
        End Using

        Using unknown As New SqlConnection(_Server.ConnectionString("NoSuchDatabase"))
            Assert.Equal(4060, Assert.Throws(Of SqlException)(Sub() unknown.Open()).Number)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsDatabasesApart()
        For Each name As String In {"StationA", "StationB"}
            Using connection As SqlConnection = CreateDatabase(name)
                NonQuery(connection, "CREATE TABLE [Note] ([Text] nvarchar(50))")
                Using command As New SqlCommand("INSERT INTO [Note] ([Text]) VALUES (@Text)", connection)
                    command.Parameters.AddWithValue("@Text", name)
                    Assert.Equal(1, command.ExecuteNonQuery())
                End Using
            End Using
        Next

        Using connection As New SqlConnection(_Server.ConnectionString("StationA"))
            connection.Open()
            Assert.Equal("StationA", Scalar(connection, "SELECT [Text] FROM [Note]"))
            connection.ChangeDatabase("StationB")
            Assert.Equal("StationB", connection.Database)
            Assert.Equal("StationB", Scalar(connection, "SELECT [Text] FROM [Note]"))
            NonQuery(connection, "USE [master]")
            Assert.Equal("master", connection.Database)

            Dim names As New List(Of String)
            Using command As New SqlCommand("SELECT [name] FROM sys.databases WHERE database_id > 4 ORDER BY [name]", connection)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        names.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Assert.Contains("StationA", names)
            Assert.Contains("StationB", names)

            NonQuery(connection, "DROP DATABASE [StationB]")
            Assert.Equal(0, Scalar(connection, "SELECT COUNT(*) FROM master.sys.databases WHERE [name] = 'StationB'"))
        End Using
        SqlConnection.ClearAllPools()
        Using dropped As New SqlConnection(_Server.ConnectionString("StationB"))
            Assert.Throws(Of SqlException)(Sub() dropped.Open())
        End Using
    End Sub

    ''' <summary>006's query for the first media item, and 008's filter on LastModifiedDateUtc with a DateTime SqlParameter.</summary>
    <Fact>
    Public Sub RunsTheProductsMediaQueries()
        Using connection As SqlConnection = CreateDatabase("Myriad")
            NonQuery(connection, "CREATE TABLE [Media] ([MediaId] int NOT NULL PRIMARY KEY, [ItemTitle] nvarchar(255), [LastModifiedDateUtc] datetime NOT NULL DEFAULT GETUTCDATE())")
            Using command As New SqlCommand("SELECT Top 1 ([MediaId]) FROM [Media] ORDER BY [MediaId]", connection)
                Assert.Null(command.ExecuteScalar())
            End Using

            Dim cutOff As New Date(2024, 6, 1, 12, 0, 0)
            Using command As New SqlCommand("INSERT INTO [Media] ([MediaId], [ItemTitle], [LastModifiedDateUtc]) VALUES (@MediaId, @ItemTitle, @LastModifiedDateUtc)", connection)
                For Each item In {(7, cutOff.AddMinutes(5)), (3, cutOff.AddDays(-1)), (9, cutOff.AddSeconds(1)), (12, cutOff.AddHours(1))}
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("@MediaId", item.Item1)
                    command.Parameters.AddWithValue("@ItemTitle", $"Item {item.Item1}")
                    command.Parameters.Add("@LastModifiedDateUtc", SqlDbType.DateTime).Value = item.Item2
                    command.ExecuteNonQuery()
                Next
            End Using

            Using command As New SqlCommand("SELECT Top 1 ([MediaId]) FROM [Media] ORDER BY [MediaId]", connection)
                Assert.Equal(3, command.ExecuteScalar())
            End Using

            Dim ids As New List(Of Integer)
            Using command As New SqlCommand("SELECT [MediaId] FROM [Media] WHERE [MediaId] >= @StartId AND [MediaId] <= @EndId" &
                                            " AND [LastModifiedDateUtc]>@LastModifiedDateUtc ORDER BY [MediaId]", connection)
                command.Parameters.AddWithValue("@StartId", 1)
                command.Parameters.AddWithValue("@EndId", 10)
                command.Parameters.Add(New SqlParameter("@LastModifiedDateUtc", SqlDbType.DateTime) With {.Value = cutOff})
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ids.Add(reader.GetInt32(0))
                    End While
                End Using
            End Using
            Assert.Equal({7, 9}, ids)

            NonQuery(connection, "INSERT INTO [Media] ([MediaId]) VALUES (20)")
            Assert.IsType(Of Date)(Scalar(connection, "SELECT MAX([LastModifiedDateUtc]) FROM [Media]"))
        End Using
    End Sub

    <Fact>
    Public Sub TransactionsCommitAndRollBack()
        Using connection As SqlConnection = CreateDatabase("Transactions")
            NonQuery(connection, "CREATE TABLE [Log] ([Id] int IDENTITY(1,1) PRIMARY KEY, [Text] nvarchar(20))")
            For Each commit As Boolean In {False, True}
                Using transaction As SqlTransaction = connection.BeginTransaction()
                    Using command As New SqlCommand("INSERT INTO [Log] ([Text]) VALUES (@Text)", connection, transaction)
                        command.Parameters.AddWithValue("@Text", commit.ToString())
                        command.ExecuteNonQuery()
                    End Using
                    If commit Then transaction.Commit() Else transaction.Rollback()
                End Using
            Next
            Assert.Equal("True", Scalar(connection, "SELECT [Text] FROM [Log]"))
            Assert.Equal(1, Scalar(connection, "SELECT COUNT(*) FROM [Log]"))
        End Using
    End Sub

End Class

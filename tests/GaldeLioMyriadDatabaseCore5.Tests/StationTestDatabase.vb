''' <summary>
''' The SQL Server stand-in with a Myriad database "Radio" (Common5's Databases.CreateDatabase)
''' holding station 1 "North", scheduled for every hour of the day with "Song hh" (media
''' 1000 + hh) at minute 0 and an empty advert break at minute 30.
''' </summary>
Public Class StationTestDatabase
    Implements IDisposable

    Public ReadOnly Property Server As New StandInServer

    Public Sub New()
        ' Mono's net.tcp channels leave an ambient transaction on the threads that opened them, which fails
        ' SqlConnection.Open there: the set-up runs with it suppressed, and the connections don't enlist.
        Using New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Assert.True(Databases.CreateDatabase(Server.ConnectionString(), "Radio", DatabaseDescription.DatabaseTypeEnum.Myriad, True))
            Execute("INSERT INTO [Stations] ([StationId], [StationName]) VALUES (1, 'North')")
            For hour As Integer = 0 To 23
                Execute("INSERT INTO [ScheduleItems] ([StationId], [HourOfDay], [Position], [ItemType], [MediaId], [ItemTitle], [Minute]) VALUES (1, @p0, 0, 0, @p1, @p2, 0), (1, @p0, 1, 1, 0, 'Break', 30)",
                        hour, 1000 + hour, $"Song {hour:00}")
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The database as the playout program at that computer opens it (Application.vb): opened
    ''' with its stations, and the location registered.
    ''' </summary>
    Public Function Open(computerName As String) As MyriadDatabase
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Using New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Assert.True(database.OpenDatabase("Radio", Server.ConnectionString() & ";Enlist=false", True, True))
            database.LocationId = database.GetLocationId(computerName, "Test", True)
        End Using
        Assert.NotEqual(0, database.LocationId)
        Return database
    End Function

    Public Sub Execute(sql As String, ParamArray values As Object())
        Using connection As New SqlConnection(Server.ConnectionString("Radio") & ";Enlist=false"), command As New SqlCommand(sql, connection)
            connection.Open()
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub

End Class

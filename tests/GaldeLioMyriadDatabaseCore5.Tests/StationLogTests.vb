''' <summary>
''' A station and its log opened as the playout program opens them (Application.OpenStation,
''' ActiveStationInfo).
''' </summary>
Public Class StationLogTests
    Implements IDisposable

    ''' <summary>
    ''' Opens station 1 of the seeded database the way a playout location would. It checks the
    ''' station's flags, how its settings are resolved, that its shared log is reused, and that the
    ''' new log has no schedule. The settings rows are inserted before the database is opened, so
    ''' RefreshStationSettings picks them up.
    ''' </summary>
    Private ReadOnly _Radio As New StationTestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
    End Sub

    <Fact>
    Public Sub AStationOpensWithItsLogAndSettings()
        ' Station 0's rows act as the fallback. SendNextItemsCount is set only for station 0,
        ' while AutoScheduleHoursAhead is set for both stations, and station 1's nextHour must
        ' win.
        _Radio.Execute("INSERT INTO [StationSettings] ([StationId], [Name], [Value]) VALUES (0, 'NowPlaying.SendNextItemsCount', '3'), (0, 'Scheduling.AutoScheduleHoursAhead', 'today'), (1, 'Scheduling.AutoScheduleHoursAhead', 'nextHour')")
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Assert.Equal("Radio", database.DatabaseDescription.DBName)

        Dim station As StationInfo = database.Stations(1)
        Assert.True(station.IsEnabled AndAlso station.StationType = StationInfo.StationTypeEnum.Broadcast AndAlso Not station.ParentStationId.HasValue)
        Assert.True(database.RefreshStationSettings(station.StationId, True))
        Dim log As ILog = DirectCast(database, MyriadDatabaseBase).GetSharedPlayoutLog(station.StationId, True)
        ' The same log instance comes back for the same station, whether it is reached through
        ' MyriadDatabaseBase or MyriadDatabase.
        Assert.Same(log, database.GetSharedPlayoutLog(1, True))
        ' The station's own setting, else station 0's, else the default.
        Assert.Equal(StationSettings.AutoScheduleHoursEnum.nextHour, log.StationSettings.Scheduling.AutoScheduleHoursAhead)
        Assert.Equal(3, log.StationSettings.NowPlaying.SendNextItemsCount)
        Assert.Equal(StationSettings.AutoScheduleHoursEnum.today, database.GetStationSettings(0, True).Scheduling.AutoScheduleHoursAhead)
        Assert.Equal(OnAirControl.StatusEnum.released, DirectCast(log, MyriadLog).OnAirControl.Status)
        ' Nothing scheduled yet.
        Assert.Null(log.ReadHourStartItem(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), True))
        ' With nothing scheduled, this lookup still returns an object, whose Reference is zero. It
        ' is not Nothing, because Reference is read from it directly.
        Assert.Equal(0L, log.ReadFirstItemSequenceAfterTime(Date.UtcNow).Reference)
    End Sub

End Class

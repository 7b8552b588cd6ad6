''' <summary>
''' The hourly schedule-ahead that ActiveStationInfo runs while its station is on air.
''' </summary>
Public Class LogAutoScheduleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test gets its
    ''' own station database.
    ''' </summary>
    Private ReadOnly _Radio As New StationTestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
    End Sub

    <Fact>
    Public Async Function TheHoursAheadAreFilledFromTheScheduleAndTheAdvertLogMerged() As Task
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim adverts As String = Path.Combine(_Radio.Server.DataFolder, "adverts.log")
        ' There is one tab-separated advert line, with its last field placing "Ad One" at half
        ' past the hour. Only the first hour later shows AdvertsMerged.
        File.WriteAllLines(adverts, {$"2030-01-01T09:00:00Z{vbTab}Advert{vbTab}Ok{vbTab}3001{vbTab}Ad One{vbTab}2030-01-01T09:30:00Z"})
        ' Advert import is switched on for station 1 and pointed at that file, so the scheduler
        ' merges it.
        _Radio.Execute("UPDATE [Stations] SET [AdvertLogImportEnabled] = 1, [AdvertLogFilePath] = @p0 WHERE [StationId] = 1", adverts)
        Dim database As MyriadDatabaseBase = _Radio.Open("Studio A")
        Dim log = DirectCast(database.GetSharedPlayoutLog(1, True), MyriadLog)
        Assert.Empty(Await log.ReadHourStartItemsAsync(nine, nine.AddHours(2), Threading.CancellationToken.None, True))

        Dim scheduler As New AutoSchedule(database, 1)
        Assert.True(Await scheduler.AutoScheduleAsync(New AutoSchedule.AutoScheduleParams(Me, nine, nine.AddHours(2), AutoSchedule.AutoScheduleParams.ReasonEnum.PlayoutStart, Nothing) With {.SilentMode = True}))

        Dim hours = Await log.ReadHourStartItemsAsync(nine, nine.AddHours(2), Threading.CancellationToken.None, True)
        Assert.Equal({"09:00 True", "10:00 False", "11:00 False"}, hours.Select(Function(h) $"{h.HourStartDateTimeUtc:HH:mm} {h.AdvertsMerged}"))
        ' This reads from the hour-start index of nine through the last index of ten. The result
        ' is both hours' items in sequence order, with the advert placed between the two songs.
        Dim items = log.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(nine), MyriadLog.GetSequenceWithLastIndex(nine.AddHours(1)), LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", True)
        Assert.Equal({$"Song {nine.ToLocalTime().Hour:00}", "Ad One", $"Song {nine.AddHours(1).ToLocalTime().Hour:00}", "Break"}, items.Select(Function(i) i.ItemTitle))
        ' The restart point after 09:20 is the advert at 09:30; an item is found again by its reference.
        Dim afterTwenty As LogItemSequence = log.ReadFirstItemSequenceAfterTime(nine.AddMinutes(20))
        Assert.Equal(items(1).ItemSequence, afterTwenty)
        Assert.Equal(afterTwenty, log.ReadItemSequence(items(1).Reference))
        ' The sequence base of the found item leads back to its hour start, which is the merged
        ' one.
        Assert.True(log.ReadHourStartItem(afterTwenty.SequenceBase, True).AdvertsMerged)
    End Function

End Class

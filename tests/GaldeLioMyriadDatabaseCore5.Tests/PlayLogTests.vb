Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Play logs written as the playout program writes them (DesktopAppShared.WritePlayLogsToDatabaseAsync)
''' and read back by the play log report (PlayLogReportViewModel).
''' </summary>
Public Class PlayLogTests
    Implements IDisposable

    ''' <summary>
    ''' Writes two play-log rows for one played song, one normal and one preview, and reads them
    ''' back through the report query. The media item is stored first, with a composer and two
    ''' artists and the title "Song 09 (edit)". The play-log entries carry a MediaItem titled "Song
    ''' 09" with no composer. The report is expected to show the play-log title together with the
    ''' stored composer, artists and length. The test then checks how the station and preview
    ''' filters change the number of rows returned.
    ''' </summary>
    Private ReadOnly _Radio As New StationTestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
    End Sub

    <Fact>
    Public Async Function APlayLogIsWrittenAndReadBackByTheReport() As Task
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Dim started As New Date(2030, 1, 1, 9, 0, 5, DateTimeKind.Utc)
        Dim song As New MediaItem(1009, "Song 09 (edit)", TimeSpan.FromMinutes(3))
        song.Copyright.Composer = "A. Writer"
        song.AddArtist(7, "The Band")
        song.AddArtist(8, "A. Singer")
        Assert.True(database.Media.WriteItem(song))
        ' The two entries differ only in PreviewMode. An OnAirOnly search without previews must
        ' therefore return exactly one row, and with IncludePreviews set it must return two.
        For Each preview As Boolean In {False, True}
            Assert.True(Await database.PlayLog.AddPlayLogAsync(New PlayLogItem With {
                .MediaId = 1009, .MediaItem = New MediaItem(1009, "Song 09", TimeSpan.FromMinutes(3)), .PlayerNumber = 2, .StartDateTimeUtc = started,
                .PlayedDuration = TimeSpan.FromSeconds(175.5), .PreviewMode = preview, .StationId = 1, .PlayedLocationId = database.LocationId,
                .MyriadLoginName = "anna", .OnAirMode = PlayLogItem.OnAirModeFlags.Controller,
                .PlayMode = PlayLogItem.PlayModeEnum.Automatic, .ExtSchedulerReference = "S-42"}, True))
        Next

        ' The window runs from midnight of the start day to one second before the next midnight.
        ' The media range ends at MaxMediaId, so item 1009 falls inside it.
        Dim search As New IPlayLog.ReadDisplayItemsParams With {.StartDateTimeUtc = started.Date, .EndDateTimeUtc = started.Date.AddDays(1).AddSeconds(-1), .EndMediaId = database.MaxMediaId, .OnAirOnly = True}
        Dim results As List(Of PlayLogItemViewModel) = Await database.PlayLog.ReadDisplayItemsAsync(search, True)
        Dim played As PlayLogItemViewModel = Assert.Single(results)
        ' One pipe-joined string compares seven fields at once. 175.5 seconds must survive the
        ' round trip exactly, and "North" is station 1's name as seeded.
        Assert.Equal("Song 09|North|Studio A (Test)|2|anna|175.5|Controller", $"{played.ItemTitle}|{played.StationName}|{played.LocationName}|{played.PlayLog.PlayerNumber}|{played.PlayLog.MyriadLoginName}|{played.PlayLog.PlayedDuration.TotalSeconds}|{played.OnAirCaption}")
        Assert.Equal(started, played.PlayLog.StartDateTimeUtc)
        ' The copyright report and the play-log export read the item's data from the play log.
        Assert.Equal("A. Writer|The Band / A. Singer|180|The Band", $"{played.PlayLog.MediaItem.Copyright.Composer}|{played.PlayLog.MediaItem.ArtistNames}|{played.PlayLog.MediaItem.MediaLength.Length.TotalSeconds}|{played.FirstArtistName}")
        ' Reference is assigned when the row is stored, so it is interpolated on both sides here
        ' and only checked to be nonzero below.
        Assert.Equal($"Automatic S-42 {played.PlayLog.Reference}", $"{played.PlayLog.PlayMode} {played.PlayLog.ExtSchedulerReference} {played.PlayLog.Reference}")
        Assert.NotEqual(0, played.PlayLog.Reference)
        search.IncludePreviews = True
        ' Station 2 has no rows, so the same window returns nothing. Switching back to station 1
        ' with previews included returns both entries.
        search.StationId = 2
        Assert.Empty(Await database.PlayLog.ReadDisplayItemsAsync(search, True))
        search.StationId = 1
        Assert.Equal(2, (Await database.PlayLog.ReadDisplayItemsAsync(search, True)).Count)
    End Function

End Class

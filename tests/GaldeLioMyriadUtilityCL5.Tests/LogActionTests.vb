Imports System.IO

''' <summary>
''' The log actions on a station's log (008-2 to 008-5) and the progress display (008-10).
''' </summary>
Public Class LogActionTests
    Implements IClassFixture(Of LogActionTests.Stations)

    ''' <summary>
    ''' The stand-in with the databases "Radio" (station 1 "North") and "Pair" (1 "East", 2 "West").
    ''' </summary>
    Public Class Stations
        Inherits MyriadServer

        ''' <summary>
        ''' Created once for the class; each test uses its own day, so their hours in Radio never
        ''' collide.
        ''' </summary>
        Public Sub New()
            CreateMyriadDatabase("Radio", "North")
            CreateMyriadDatabase("Pair", "East", "West")
        End Sub
    End Class

    Private ReadOnly _Server As Stations

    Public Sub New(server As Stations)
        _Server = server
    End Sub

    Private Function RunOn(database As String, ParamArray args As String()) As (ExitCode As Integer, Output As String)
        ' Profile, database and silent come first, and the action's own arguments follow.
        Return RunUtility(_Server.Folder, {"/Profile=Test", $"/Database={database}", "/silent"}.Concat(args).ToArray())
    End Function

    ''' <summary>
    ''' The titles of station 1's items in Radio from the hour of fromUtc to that of toUtc.
    ''' </summary>
    Private Function Titles(fromUtc As Date, toUtc As Date) As List(Of String)
        ' Covers from the first index of fromUtc's hour to the last index of toUtc's, so whole
        ' hours are included, in log order.
        Return _Server.Query("Radio", "SELECT [ItemTitle] FROM [LogItems] WHERE [StationId] = 1 AND [ItemSequence] BETWEEN @p0 AND @p1 ORDER BY [ItemSequence]",
                             MyriadLog.GetSequenceWithHourStartIndex(fromUtc).Value, MyriadLog.GetSequenceWithLastIndex(toUtc).Value)
    End Function

    ''' <summary>
    ''' What the schedule puts in the hour.
    ''' </summary>
    Private Shared Function Scheduled(hourUtc As Date) As String()
        ' The song title uses the local hour, so expectations follow the machine's time zone: at
        ' UTC+1 the 09:00 UTC hour gives "Song 10".
        Return {$"Song {hourUtc.ToLocalTime().Hour:00}", "Break", "Tune"}
    End Function

    <Fact>
    Public Sub ScheduleLogFillsTheMissingHoursAndShowsProgress()
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        ' 09:20 and 11:10 fall inside hours 9 and 11, so the whole hours 9, 10 and 11 are
        ' scheduled, three items each.
        Dim run = RunOn("Radio", "/action=ScheduleLog", "/start=2030-01-01T09:20:00Z", "/end=2030-01-01T11:10:00Z")
        Assert.Equal(0, run.ExitCode)
        Assert.Equal(Scheduled(nine).Concat(Scheduled(nine.AddHours(1))).Concat(Scheduled(nine.AddHours(2))), Titles(nine, nine.AddHours(2)))
        ' The display: the caption in 50 columns, a space, then the 30-character bar, full at the end.
        Dim display As String = run.Output.Split({vbCr, vbLf}, StringSplitOptions.None).Single(Function(l) l.StartsWith("Scheduling ") AndAlso l.Contains("["))
        ' The bar's "[" sits at index 50, and the line ends with 30 "x" between brackets.
        Assert.Equal("[", display.Substring(50, 1))
        Assert.EndsWith("[" & New String("x"c, 30) & "]", display)

        ' Marks hour 9's first item, so the next run shows that hour 9 was kept and not
        ' rescheduled.
        _Server.Execute("Radio", "UPDATE [LogItems] SET [ItemTitle] = 'Kept' WHERE [StationId] = 1 AND [ItemSequence] = @p0", MyriadLog.GetSequenceWithHourStartIndex(nine).Value)
        ' 08:00 to 09:00 covers hour 8, which is missing, and hour 9, which is present; only the
        ' missing hour is filled.
        run = RunOn("Radio", "/action=ScheduleLog", "/start=2030-01-01T08:00:00Z", "/end=2030-01-01T09:00:00Z")
        Assert.Equal(0, run.ExitCode)
        Assert.Equal(Scheduled(nine.AddHours(-1)).Concat({"Kept", "Break", "Tune"}), Titles(nine.AddHours(-1), nine))
    End Sub

    <Fact>
    Public Sub ExportLogWritesTheHoursItems()
        Dim nine As New Date(2030, 1, 2, 9, 0, 0, DateTimeKind.Utc)
        ' Hours 9 and 10 give six items, plus a header line: seven lines.
        Assert.Equal(0, RunOn("Radio", "/action=ScheduleLog", "/start=2030-01-02T09:00:00Z", "/end=2030-01-02T10:00:00Z").ExitCode)
        ' The space in the filename shows that such a name passes through the argument whole.
        Dim file As String = Path.Combine(NewFolder(), "exported log.txt")
        Dim run = RunOn("Radio", "/action=ExportLog", "/start=2030-01-02T09:00:00Z", "/end=2030-01-02T10:00:00Z", $"/filename={file}")
        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Result: Success", run.Output)
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Equal("# Myriad log of station 1 ('North') from 2030-01-02T09:00:00Z", lines(0))
        ' Tab-separated fields: hour start, type, status, media id, title and the item's own time;
        ' a song's media id is 1000 plus the local hour.
        Assert.Equal($"2030-01-02T09:00:00Z{vbTab}Music{vbTab}Ok{vbTab}{1000 + nine.ToLocalTime().Hour}{vbTab}Song {nine.ToLocalTime().Hour:00}{vbTab}2030-01-02T09:00:00Z", lines(1))
        Assert.Equal($"2030-01-02T09:00:00Z{vbTab}Advert{vbTab}NoMedia{vbTab}0{vbTab}Break{vbTab}2030-01-02T09:30:00Z", lines(2))
        ' lines(6) is the last item, hour 10's Tune, with media id 2000.
        Assert.Equal($"2030-01-02T10:00:00Z{vbTab}Music{vbTab}Ok{vbTab}2000{vbTab}Tune{vbTab}2030-01-02T10:45:00Z", lines(6))
        Assert.Equal(7, lines.Length)

        ' The folder does not exist; the export fails with 255 rather than creating it.
        run = RunOn("Radio", "/action=ExportLog", "/start=2030-01-02T09:00:00Z", "/end=2030-01-02T10:00:00Z", $"/filename={Path.Combine(NewFolder(), "missing", "log.txt")}")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Result: Failed!", run.Output)
    End Sub

    <Fact>
    Public Sub ImportLogBringsBackExportedHours()
        Dim nine As New Date(2030, 1, 3, 9, 0, 0, DateTimeKind.Utc)
        Dim folder As String = NewFolder()
        Dim range As String() = {"/start=2030-01-03T09:00:00Z", "/end=2030-01-03T10:00:00Z"}
        Assert.Equal(0, RunOn("Radio", {"/action=ScheduleLog"}.Concat(range).ToArray()).ExitCode)
        Assert.Equal(0, RunOn("Radio", {"/action=ExportLog", $"/filename={Path.Combine(folder, "a.log")}"}.Concat(range).ToArray()).ExitCode)
        ' RemoveLog empties both hours, so anything found afterwards came from the import.
        Assert.Equal(0, RunOn("Radio", {"/action=RemoveLog"}.Concat(range).ToArray()).ExitCode)
        Assert.Empty(Titles(nine, nine.AddHours(1)))

        ' ImportLog reads the station's configured path and enable flag from its Stations row, not
        ' a filename given on the command line.
        _Server.Execute("Radio", "UPDATE [Stations] SET [MainLogImportEnabled] = 1, [MainLogFilePath] = @p0 WHERE [StationId] = 1", Path.Combine(folder, "a.log"))
        Dim run = RunOn("Radio", {"/action=ImportLog", "/mode=main"}.Concat(range).ToArray())
        Assert.Equal(0, run.ExitCode)
        Assert.Equal(0, RunOn("Radio", {"/action=ExportLog", $"/filename={Path.Combine(folder, "b.log")}"}.Concat(range).ToArray()).ExitCode)
        ' Importing and then exporting reproduces a.log's text exactly.
        Assert.Equal(IO.File.ReadAllText(Path.Combine(folder, "a.log")), IO.File.ReadAllText(Path.Combine(folder, "b.log")))

        ' Hours already in the log are replaced only with /overwrite.
        _Server.Execute("Radio", "UPDATE [LogItems] SET [ItemTitle] = 'Edited' WHERE [StationId] = 1 AND [ItemSequence] = @p0", MyriadLog.GetSequenceWithHourStartIndex(nine).Value)
        Assert.Equal(0, RunOn("Radio", {"/action=ImportLog", "/mode=main"}.Concat(range).ToArray()).ExitCode)
        Assert.Equal("Edited", Titles(nine, nine)(0))
        ' With /overwrite, hour 9 is replaced from a.log and its scheduled titles come back.
        Assert.Equal(0, RunOn("Radio", {"/action=ImportLog", "/mode=main", "/overwrite"}.Concat(range).ToArray()).ExitCode)
        Assert.Equal(Scheduled(nine).Concat(Scheduled(nine.AddHours(1))), Titles(nine, nine.AddHours(1)))
    End Sub

    <Fact>
    Public Sub ImportLogMergesAdvertsIntoTheirBreaks()
        Dim nine As New Date(2030, 1, 4, 9, 0, 0, DateTimeKind.Utc)
        Dim range As String() = {"/start=2030-01-04T09:00:00Z", "/end=2030-01-04T10:00:00Z"}
        Assert.Equal(0, RunOn("Radio", {"/action=ScheduleLog"}.Concat(range).ToArray()).ExitCode)
        Dim adverts As String = Path.Combine(NewFolder(), "adverts.log")
        ' Builds a line in the export format; the hour start comes from the first two characters
        ' of the break time, and the break time is the item time.
        Dim advert = Function(breakTime As String, mediaId As Integer, title As String) String.Join(vbTab, $"2030-01-04T{breakTime.Substring(0, 2)}:00:00Z", "Advert", "Ok", mediaId, title, $"2030-01-04T{breakTime}:00Z")
        ' The schedule's break is at half past (as exported), so the 09:15 advert has no slot and
        ' is not imported; the 10:30 one goes into hour 10's break.
        IO.File.WriteAllLines(adverts, {advert("09:30", 501, "Ad One"), advert("09:30", 502, "Ad Two"), advert("09:15", 503, "No Slot"), advert("10:30", 504, "Ad Three")})
        _Server.Execute("Radio", "UPDATE [Stations] SET [AdvertLogImportEnabled] = 1, [AdvertLogFilePath] = @p0 WHERE [StationId] = 1", adverts)

        Dim run = RunOn("Radio", {"/action=ImportLog", "/mode=adverts"}.Concat(range).ToArray())
        Assert.Equal(0, run.ExitCode)
        Dim song = Function(hour As Date) Scheduled(hour)(0)
        ' The adverts take the Break item's place, in file order.
        Assert.Equal({song(nine), "Ad One", "Ad Two", "Tune", song(nine.AddHours(1)), "Ad Three", "Tune"}, Titles(nine, nine.AddHours(1)))
        ' The query returns values as text, so the merged flag reads "True" for both hours.
        Assert.Equal({"True", "True"}, _Server.Query("Radio", "SELECT [AdvertsMerged] FROM [LogHours] WHERE [StationId] = 1 AND [HourStartDateTimeUtc] BETWEEN @p0 AND @p1", nine, nine.AddHours(1)))

        ' Breaks that hold adverts are replaced only with /overwrite.
        IO.File.WriteAllLines(adverts, {advert("09:30", 505, "Ad New")})
        ' "ads" is accepted as a mode, like "adverts".
        Assert.Equal(0, RunOn("Radio", {"/action=ImportLog", "/mode=ads"}.Concat(range).ToArray()).ExitCode)
        ' Hour 9's break already holds adverts, so without /overwrite the new file changes
        ' nothing.
        Assert.Equal({song(nine), "Ad One", "Ad Two", "Tune"}, Titles(nine, nine))
        Assert.Equal(0, RunOn("Radio", {"/action=ImportLog", "/mode=ads", "/overwrite"}.Concat(range).ToArray()).ExitCode)
        Assert.Equal({song(nine), "Ad New", "Tune"}, Titles(nine, nine))
    End Sub

    <Fact>
    Public Sub RemoveLogDeletesTheHours()
        Dim nine As New Date(2030, 1, 5, 9, 0, 0, DateTimeKind.Utc)
        Assert.Equal(0, RunOn("Radio", "/action=ScheduleLog", "/start=2030-01-05T09:00:00Z", "/end=2030-01-05T11:00:00Z").ExitCode)
        ' 10:30 lies within hour 10, so only hour 10 is removed: its items and its LogHours row.
        Dim run = RunOn("Radio", "/action=RemoveLog", "/start=2030-01-05T10:00:00Z", "/end=2030-01-05T10:30:00Z")
        Assert.Equal(0, run.ExitCode)
        Assert.Equal(Scheduled(nine).Concat(Scheduled(nine.AddHours(2))), Titles(nine, nine.AddHours(2)))
        ' Two LogHours rows remain, for hours 9 and 11.
        Assert.Equal(2, _Server.Query("Radio", "SELECT [HourStartDateTimeUtc] FROM [LogHours] WHERE [StationId] = 1 AND [HourStartDateTimeUtc] BETWEEN @p0 AND @p1", nine, nine.AddHours(2)).Count)
    End Sub

    <Fact>
    Public Sub LogActionsRefuseWhatTheyCantDo()
        Dim run = RunOn("Radio", "/action=ScheduleLog", "/start=2030-01-06T09:00:00Z")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You must specify a start and end date on the command line using /start=<startdate> /end=<enddate>", run.Output)

        run = RunOn("Radio", "/action=RemoveLog", "/start=2030-01-06T10:00:00Z", "/end=2030-01-06T09:59:00Z")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You must specify a start date that is before the end date!", run.Output)

        ' A start equal to the end is not refused; the run gets as far as the missing filename.
        run = RunOn("Radio", "/action=ExportLog", "/start=2030-01-06T09:00:00Z", "/end=2030-01-06T09:00:00Z")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You must specify a filename", run.Output)

        ' Pair has two stations, so leaving out /StationId and naming station 3, which does not
        ' exist, both exit and list them.
        For Each stationId As String In {"", "/StationId=3"}
            run = RunOn("Pair", "/action=ScheduleLog", "/start=2030-01-06T09:00:00Z", "/end=2030-01-06T09:00:00Z", stationId)
            Assert.Equal(255, run.ExitCode)
            Assert.Contains("Available stations are : 1 ('East'), 2 ('West')", run.Output)
        Next
        ' Equal start and end schedule one hour: three items, for station 2 only.
        Assert.Equal(0, RunOn("Pair", "/action=ScheduleLog", "/start=2030-01-06T09:00:00Z", "/end=2030-01-06T09:00:00Z", "/StationId=2").ExitCode)
        ' Columns come back joined by "|": station 2 has 3 items and station 1 has none.
        Assert.Equal({"2|3"}, _Server.Query("Pair", "SELECT [StationId], COUNT(*) FROM [LogItems] GROUP BY [StationId]"))

        ' Station 1 in Pair has no import paths set for either mode.
        run = RunOn("Pair", "/action=ImportLog", "/start=2030-01-06T09:00:00Z", "/end=2030-01-06T09:00:00Z", "/StationId=1", "/mode=main")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: There are no file locations setup for main log import", run.Output)
        run = RunOn("Pair", "/action=ImportLog", "/start=2030-01-06T09:00:00Z", "/end=2030-01-06T09:00:00Z", "/StationId=1", "/mode=adverts")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: There are no file locations setup for advert log import", run.Output)
    End Sub

End Class

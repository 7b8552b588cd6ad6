Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The play-log report (PlayLogReportViewModel, as PlayLogsReportWindow makes it over the open
''' database) lists the stations and locations (by name) and finds the play logs written to the stand-in.
''' </summary>
Public Class PlayLogReportTests

    <Fact>
    Public Async Function TheReportFindsThePlayLogsOnAirOnly() As Task
        Dim radio As StationTestDatabase, database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass), report As PlayLogReportViewModel
        ' Mono's net.tcp channels (PlayoutSvcSubscriberTests) leave an ambient transaction on the threads that opened them, which
        ' fails SqlConnection.Open there: the stand-in is set up with it suppressed, and the database (on pool threads too) doesn't enlist.
        Using noTransaction As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            radio = New StationTestDatabase
            Assert.True(database.OpenDatabase("Radio", radio.Server.ConnectionString() & ";Enlist=false", True, True))
            ' Studio A becomes the location that the play logs are written with; Annex only exists
            ' so that the location filter has a second entry, and a nonzero id shows it was made.
            database.LocationId = database.GetLocationId("Studio A", "Test", True)
            Assert.NotEqual(0, database.GetLocationId("Annex", "Test", True))
            ' The view model is built inside the suppressing scope, so any database reads its
            ' constructor does also run without the ambient transaction.
            report = New PlayLogReportViewModel(database)
        End Using
        Using radio
            Assert.Equal("<All Stations>|North", String.Join("|", report.StationFilterList.Select(Function(s) s.Model.StationName)))
            ' Annex is listed before Studio A although it was added second, so locations are shown
            ' sorted by their "name (group)" text after the All entry.
            Assert.Equal("<All Locations>|Annex (Test)|Studio A (Test)", String.Join("|", report.LocationFilterList.Select(Function(l) l.LocationName)))
            ' The end of the media id range defaults to the database's highest media id.
            Assert.Equal(CInt(database.MaxMediaId), report.SearchParams.EndMediaId)
            Dim started As New Date(2030, 1, 1, 9, 0, 5, DateTimeKind.Utc)
            ' Two logs of the same song are written: the on-air one at started, and the preview
            ' one five minutes later.
            For Each preview As Boolean In {False, True}
                Assert.True(Await database.PlayLog.AddPlayLogAsync(New PlayLogItem With {
                    .MediaId = 1009, .MediaItem = New MediaItem(1009, "Song 09", TimeSpan.FromMinutes(3)), .PlayerNumber = 2, .StartDateTimeUtc = started.AddMinutes(If(preview, 5, 0)),
                    .PlayedDuration = TimeSpan.FromSeconds(175), .PreviewMode = preview, .StationId = 1, .PlayedLocationId = database.LocationId,
                    .MyriadLoginName = "anna", .OnAirMode = PlayLogItem.OnAirModeFlags.Controller}, True))
            Next
            With report.SearchParams
                .StartDateTimeUtc = started.Date
                ' The search covers the whole UTC day of the logs, from midnight to 23:59:59.
                .EndDateTimeUtc = started.Date.AddDays(1).AddSeconds(-1)
                .OnAirOnly = True
            End With
            ' With OnAirOnly set, only the non-preview row comes back; its 175-second duration
            ' prints as TotalSeconds.
            Assert.Equal(New String() {"Song 09|North|anna|175"}, Await SearchAsync(report))
            report.SearchParams.IncludePreviews = True
            Assert.Equal(2, (Await SearchAsync(report)).Length)
            ' Station 2 has no play logs, so even with previews included the search finds nothing.
            report.SearchParams.StationId = 2
            Assert.Empty(Await SearchAsync(report))
        End Using
    End Function

    ''' <summary>Runs the report's search command as its window does, and waits for the results.</summary>
    Private Shared Async Function SearchAsync(report As PlayLogReportViewModel) As Task(Of String())
        report.SearchPlayLogsCommand.Execute()
        Dim waited As Integer = 0
        ' Execute returns before the search ends, and IsBusy stays True until it does; polling
        ' every 100 ms, the assert fails after 600 polls, or 60 seconds.
        Do While report.IsBusy
            Assert.True(waited < 60000, "the search did not finish")
            Await Task.Delay(100)
            waited += 100
        Loop
        Assert.NotNull(report.Results)
        Return report.Results.Select(Function(p) $"{p.ItemTitle}|{p.StationName}|{p.PlayLog.MyriadLoginName}|{p.PlayLog.PlayedDuration.TotalSeconds}").ToArray
    End Function

End Class

''' <summary>The report's date ranges: whole local days, weeks from the culture's first day, calendar months and quarters.</summary>
Public Class PlayLogReportDateRangeTests

    <Fact>
    Public Sub TheRangesCoverWholeLocalPeriods()
        ' Nothing is passed for the database, since SelectDateRange only computes the dates.
        Dim report As New PlayLogReportViewModel(Nothing)
        Dim range = Function(r As PlayLogReportViewModel.DateTimeSelectionEnum?) As Date()
                        report.SelectDateRange(r)
                        ' Both ends are turned back into local time, because the ranges are whole
                        ' local periods that are stored as UTC.
                        Return {report.SearchParams.StartDateTimeUtc.ToLocalTime, report.SearchParams.EndDateTimeUtc.ToLocalTime}
                    End Function
        Dim today As Date = Date.Today
        Dim thisMonth As New Date(today.Year, today.Month, 1)
        Assert.Equal({today.AddDays(-1), today.AddSeconds(-1)}, range(PlayLogReportViewModel.DateTimeSelectionEnum.Yesterday))
        Assert.Equal({thisMonth.AddMonths(-1), thisMonth.AddSeconds(-1)}, range(PlayLogReportViewModel.DateTimeSelectionEnum.LastMonth))
        ' No selection at all gives the same range as LastMonth.
        Assert.Equal({thisMonth.AddMonths(-1), thisMonth.AddSeconds(-1)}, range(Nothing))
        Dim quarter As Date() = range(PlayLogReportViewModel.DateTimeSelectionEnum.LastQuarter)
        Assert.Equal({1, quarter(0).AddMonths(3).AddSeconds(-1)}, {quarter(0).Day, quarter(1)})
        ' The last quarter has to end just before the current quarter starts; in August, for
        ' example, ((8 - 1) \ 3) * 3 + 1 = 7, so it runs from April 1 to the second before July 1.
        Assert.Equal(New Date(today.Year, ((today.Month - 1) \ 3) * 3 + 1, 1), quarter(0).AddMonths(3))
        Dim week As Date() = range(PlayLogReportViewModel.DateTimeSelectionEnum.ThisWeek)
        Assert.Equal(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek, week(0).DayOfWeek)
        Assert.InRange(today, week(0), week(1))
        ' LastWeek begins exactly seven days before the start of ThisWeek.
        Assert.Equal(week(0).AddDays(-7), range(PlayLogReportViewModel.DateTimeSelectionEnum.LastWeek)(0))
    End Sub

End Class

Imports System.Windows

Namespace Reports

    ''' <summary>
    ''' Reports on the hours of a station's log, each shown in a <see cref="ReportWindow"/>: a line
    ''' for each hour or item found, referring to it.
    ''' </summary>
    Public NotInheritable Class ScheduledLog

        ''' <summary>
        ''' Each hour from the hour of fromUtc to that of toUtc: how many items it holds, and
        ''' whether the advert log is merged into it.
        ''' </summary>
        Public Shared Function RunScheduledHourInfoReport(owner As Window, log As ILog, fromUtc As Date, toUtc As Date, silent As Boolean) As ReportWindow
            Return Run(owner, "Scheduled Log Hour Information", log, fromUtc, toUtc, silent,
                       Sub(hourUtc, hour, items, result)
                           If hour Is Nothing Then
                               result.Add(HourLine(hourUtc, "Not in the log"))
                           Else
                               result.Add(HourLine(hourUtc, $"{items.Count} items, {items.Where(Function(i) i.ItemType = MyriadItemTypes.Advert).Count()} adverts, adverts {If(hour.AdvertsMerged, "merged", "not merged")}"))
                           End If
                       End Sub)
        End Function

        ''' <summary>
        ''' What would stop the hours from playing as scheduled: hours missing from the log,
        ''' hours of a station that imports its advert log that it is not merged into, and items
        ''' without media.
        ''' </summary>
        Public Shared Function RunScheduleWarningsReport(owner As Window, log As ILog, fromUtc As Date, toUtc As Date, silent As Boolean) As ReportWindow
            Return Run(owner, "Scheduled Log Warnings", log, fromUtc, toUtc, silent,
                       Sub(hourUtc, hour, items, result)
                           If hour Is Nothing Then
                               result.Add(HourLine(hourUtc, "The hour is not in the log"))
                               Return
                           End If
                           If log.StationSettings.AdvertLogs.IsImportEnabled AndAlso Not hour.AdvertsMerged Then result.Add(HourLine(hourUtc, "The advert log is not merged"))
                           result.AddRange(From i In items Where i.ItemStatus = LogItemStatusEnum.NoMedia Select ItemLine(i, $"'{i.ItemTitle}' has no media"))
                       End Sub)
        End Function

        ''' <summary>
        ''' Where the log differs from the station's schedule: for each hour, the scheduled media
        ''' that the hour does not hold and the media it holds that are not scheduled (adverts
        ''' apart, as the advert log puts them in).
        ''' </summary>
        Public Shared Function RunScheduledLogDiscrepancyReport(owner As Window, database As MyriadDatabaseBase, log As ILog, fromUtc As Date, toUtc As Date, silent As Boolean) As ReportWindow
            Dim schedule = AutoSchedule.ReadSchedule(database, DirectCast(log, MyriadLog).StationInfo.StationId).Where(Function(s) s.ItemType <> MyriadItemTypes.Advert).ToLookup(Function(s) s.HourOfDay)
            Return Run(owner, "Scheduled Log Discrepancies", log, fromUtc, toUtc, silent,
                       Sub(hourUtc, hour, items, result)
                           If hour Is Nothing Then Return
                           Dim scheduled = schedule(hourUtc.ToLocalTime().Hour).ToList()
                           Dim logged = items.Where(Function(i) i.ItemType <> MyriadItemTypes.Advert).ToList()
                           result.AddRange(From s In scheduled Where Not logged.Any(Function(i) i.MediaId = s.MediaId)
                                           Select HourLine(hourUtc, $"Scheduled '{s.ItemTitle}' ({s.MediaId}) is not in the hour"))
                           result.AddRange(From i In logged Where Not scheduled.Any(Function(s) s.MediaId = i.MediaId)
                                           Select ItemLine(i, $"'{i.ItemTitle}' ({i.MediaId}) is not scheduled"))
                       End Sub)
        End Function

        ''' <summary>
        ''' Reads each hour of the range and its items, has addLines add the report's lines for
        ''' it (the hour's start; the hour, Nothing when it is not in the log; its items), and
        ''' shows them. Nothing (reported)
        ''' when the log can't be read.
        ''' </summary>
        Private Shared Function Run(owner As Window, title As String, log As ILog, fromUtc As Date, toUtc As Date, silent As Boolean,
                                    addLines As Action(Of Date, ILog.HourStartItem, LogItems, List(Of ReportWindow.ReportItem))) As ReportWindow
            Dim playoutLog = DirectCast(log, MyriadLog)
            Dim hours As List(Of ILog.HourStartItem)
            Try
                hours = playoutLog.ReadHourStartItems(fromUtc, toUtc)
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError("reading log hours", ex, silent)
                Return Nothing
            End Try
            Dim result As New List(Of ReportWindow.ReportItem)
            For Each hourUtc As Date In MyriadLog.GetHours(fromUtc, toUtc)
                Dim hour = hours.FirstOrDefault(Function(h) h.HourStartDateTimeUtc = hourUtc)
                Dim items As New LogItems
                If hour IsNot Nothing Then
                    items = playoutLog.ReadItems(MyriadLog.GetSequenceWithHourStartIndex(hourUtc), MyriadLog.GetSequenceWithLastIndex(hourUtc), LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", silent)
                    If items Is Nothing Then Return Nothing
                End If
                addLines(hourUtc, hour, items, result)
            Next
            Dim window As New ReportWindow($"{title}: {playoutLog.StationInfo.StationName}, {fromUtc.ToLocalTime:g} to {toUtc.ToLocalTime:g}", result) With {.Owner = owner}
            window.Show()
            Return window
        End Function

        Private Shared Function HourLine(hourUtc As Date, text As String) As ReportWindow.ReportItem
            Return New ReportWindow.ReportItem With {.Caption = hourUtc.ToLocalTime().ToString("g"), .Text = text, .Reference = hourUtc}
        End Function

        Private Shared Function ItemLine(item As LogItem, text As String) As ReportWindow.ReportItem
            Return New ReportWindow.ReportItem With {.Caption = item.ReferenceDateTimeUtc.ToLocalTime().ToString("g"), .Text = text, .Reference = item.ItemSequence}
        End Function

    End Class

End Namespace

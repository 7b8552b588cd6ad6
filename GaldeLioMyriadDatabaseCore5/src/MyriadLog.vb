''' <summary>
''' A station's log: hours ([LogHours]) holding items ([LogItems]) in sequence order. Hours are
''' filled by AutoSchedule and by importing the station's log files (<see cref="ScheduledLogFile"/>),
''' and advert breaks by merging its advert log.
''' </summary>
Public Class MyriadLog
    Implements ILog

    ''' <summary>
    ''' Every query opens its own connection through this database's GetNewDbConnection, so the log
    ''' holds no connection between calls. A call made after CloseDatabase fails with
    ''' InvalidOperationException, which each method here catches or passes on.
    ''' </summary>
    Private ReadOnly _Database As MyriadDatabaseBase

    ''' <summary>
    ''' GetSharedPlayoutLog builds one log per station and keeps it until CloseDatabase.
    ''' CloseDatabase switches off database notifications on the OnAirControl made here.
    ''' </summary>
    Friend Sub New(database As MyriadDatabaseBase, stationInfo As StationInfo, stationSettings As StationSettings)
        _Database = database
        Me.StationInfo = stationInfo
        Me.StationSettings = stationSettings
        ' The on-air control is built once, for this station's id. It lives as long as this shared
        ' log.
        OnAirControl = New OnAirControl(database, stationInfo.StationId)
    End Sub

    Public ReadOnly Property StationInfo As StationInfo
    Public ReadOnly Property StationSettings As StationSettings Implements ILog.StationSettings
    Public Property QaeState As QaeStateInfo Implements ILog.QaeState

    ''' <summary>
    ''' Raised by SetItemChainTypeAsync from inside Task.Run, so handlers run on a thread-pool
    ''' thread, not on the caller's.
    ''' </summary>
    Public Event ItemChangedEvent(sender As ILog, reference As Long, changeType As ILog.ItemChangeTypeEnum, newValue As Object) Implements ILog.ItemChangedEvent

    ''' <summary>
    ''' Which location controls the station on air, as this program (the database's LocationId)
    ''' sees and changes it.
    ''' </summary>
    Public ReadOnly Property OnAirControl As OnAirControl

#Region "parameters and results"

    ''' <summary>
    ''' What an import reports beyond its result: nothing, or its errors (which it reports
    ''' anyway, unless silent).
    ''' </summary>
    Public Enum ImportLogReportingEnum
        None
        ErrorsOnly
    End Enum

    ''' <summary>
    ''' Times are UTC. StartDateUtc is rounded down to the start of its hour. EndDateUtc is not
    ''' rounded, so the last hour taken is the one that EndDateUtc falls in. Progress may be
    ''' Nothing.
    ''' </summary>
    Public Class ImportLogParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        ''' <summary>
        ''' Replace hours already in the log; otherwise they stay as they are.
        ''' </summary>
        Public Property OverwriteExisting As Boolean
        Public Property Reporting As ImportLogReportingEnum
        Public Property Progress As ProgressClass
    End Class

    ''' <summary>
    ''' The constructor sets every property except OverWriteExistingBreaks. That one stays False
    ''' unless it is set afterwards, so by default only breaks with no Ok advert are filled.
    ''' </summary>
    Public Class MergeAdvertLogsParams
        Public Sub New(startDateUtc As Date, endDateUtc As Date, silentMode As Boolean, reporting As ImportLogReportingEnum, progress As ProgressClass)
            Me.StartDateUtc = startDateUtc
            Me.EndDateUtc = endDateUtc
            Me.SilentMode = silentMode
            Me.Reporting = reporting
            Me.Progress = progress
        End Sub

        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property SilentMode As Boolean
        Public Property Reporting As ImportLogReportingEnum
        Public Property Progress As ProgressClass
        ''' <summary>
        ''' Replace breaks that already hold adverts; otherwise only empty breaks are filled.
        ''' </summary>
        Public Property OverWriteExistingBreaks As Boolean
    End Class

    ''' <summary>
    ''' TotalBreaksFound counts every advert break in the file within the range, including breaks
    ''' that had no slot or were skipped. TotalAdvertsMerged counts only the adverts actually
    ''' written.
    ''' </summary>
    Public Class MergeAdvertLogResults
        Public Property Success As Boolean
        Public Property TotalBreaksFound As Integer
        Public Property TotalAdvertsMerged As Integer

        ''' <summary>
        ''' For example, a successful merge gives "12 adverts merged in 4 breaks". A failure gives
        ''' "Failed", even when some hours were already written before the error, because each hour
        ''' is committed on its own.
        ''' </summary>
        Public Function GetResultsString() As String
            Return If(Success, $"{TotalAdvertsMerged} adverts merged in {TotalBreaksFound} breaks", "Failed")
        End Function
    End Class

    ''' <summary>
    ''' Progress may be Nothing. DeleteHourAsync leaves it Nothing and sets only the times and
    ''' SilentMode.
    ''' </summary>
    Public Class DeleteHoursParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property Progress As ProgressClass
        Public Property Reporting As ImportLogReportingEnum
        ''' <summary>
        ''' Errors are logged, not shown.
        ''' </summary>
        Public Property SilentMode As Boolean
    End Class

    ''' <summary>
    ''' The items ReadDisplayItemsAsync read.
    ''' </summary>
    Public Class ReadDisplayItemsResult
        Public Property LogItems As LogItems
    End Class

#End Region

#Region "sequences"

    ''' <summary>
    ''' The last index of an hour.
    ''' </summary>
    Public Const SequenceLastHourIndex As Integer = CInt(LogItemSequence.IndexesPerHour - 1)

    ''' <summary>
    ''' Index 0 of the hour. Its HourStartDateTimeUtc is the start of the hour that hourUtc falls
    ''' in, so the methods below call this just to round a time down to its hour.
    ''' </summary>
    Public Shared Function GetSequenceWithHourStartIndex(hourUtc As Date) As LogItemSequence
        Return New LogItemSequence(hourUtc, 0)
    End Function

    ''' <summary>
    ''' Together with GetSequenceWithHourStartIndex, this gives the inclusive bounds that cover
    ''' every item sequence of one hour in the BETWEEN queries.
    ''' </summary>
    Public Shared Function GetSequenceWithLastIndex(hourUtc As Date) As LogItemSequence
        Return New LogItemSequence(hourUtc, SequenceLastHourIndex)
    End Function

    ''' <summary>
    ''' The start of each hour from the one startUtc falls in to the one endUtc falls in.
    ''' </summary>
    Friend Shared Function GetHours(startUtc As Date, endUtc As Date) As List(Of Date)
        ' Worked example: startUtc 10:20 and endUtc 12:00 give 10:00, 11:00 and 12:00. An endUtc
        ' of 11:59 gives 10:00 and 11:00. An endUtc before the start hour gives an empty list.
        Dim result As New List(Of Date)
        Dim hour As Date = GetSequenceWithHourStartIndex(startUtc).HourStartDateTimeUtc
        ' The end is compared against each hour's start, so the hour that endUtc falls in is
        ' included. This matches the [LogHours] queries, which compare [HourStartDateTimeUtc]
        ' against the unrounded end.
        Do While hour <= endUtc
            result.Add(hour)
            hour = hour.AddHours(1)
        Loop
        Return result
    End Function

#End Region

#Region "reading and writing hours"

    ''' <summary>
    ''' The items from one sequence to another, in log order; filter, when given, is a T-SQL
    ''' condition on the [LogItems] columns. Nothing when they can't be read.
    ''' </summary>
    Public Function ReadItems(fromSequence As LogItemSequence, toSequence As LogItemSequence, additionalInfo As LogItem.AdditionalInfoEnum, filter As String, silent As Boolean) As LogItems
        ' Traces the sequence range on entry; ExitMethod2 traces the outcome on each return path.
        EnterMethod2(DbCoreShared.DebugMode, $"{fromSequence.Value} to {toSequence.Value}")
        Dim result As New LogItems
        Try
            ' BETWEEN includes both ends. The caller's filter is wrapped in parentheses, so an OR
            ' inside it cannot widen the station and range conditions. ORDER BY puts the items in
            ' log order.
            Using connection As SqlConnection = _Database.GetNewDbConnection(),
                  command As New SqlCommand("SELECT [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc] FROM [LogItems] " &
                                            "WHERE [StationId] = @StationId AND [ItemSequence] BETWEEN @FromSequence AND @ToSequence" &
                                            If(String.IsNullOrWhiteSpace(filter), "", $" AND ({filter})") & " ORDER BY [ItemSequence]", connection)
                command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
                command.Parameters.AddWithValue("@FromSequence", fromSequence.Value)
                command.Parameters.AddWithValue("@ToSequence", toSequence.Value)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Columns are read by position, so they must stay in the SELECT's order.
                        ' The reader returns Unspecified kind for the date, so it is marked Utc to
                        ' compare correctly with the UTC times used everywhere else.
                        result.Add(New LogItem With {.ItemSequence = New LogItemSequence(reader.GetInt64(0)),
                                                     .ItemType = CType(reader.GetInt32(1), MyriadItemTypes),
                                                     .ItemStatus = CType(reader.GetInt32(2), LogItemStatusEnum),
                                                     .MediaId = reader.GetInt32(3),
                                                     .ItemTitle = reader.GetString(4),
                                                     .ReferenceDateTimeUtc = Date.SpecifyKind(reader.GetDateTime(5), DateTimeKind.Utc)})
                    End While
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ' The failure is reported here, and the caller gets Nothing. MergeAdvertLogAsync and
            ' RemoveAdvertsAsync turn that Nothing into an InvalidOperationException so their own
            ' catch stops the run.
            ReportError("reading log items", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return Nothing
        End Try
        ExitMethod2(DbCoreShared.DebugMode, $"{result.Count} items")
        Return result
    End Function

    ''' <summary>
    ''' The start times of the hours in the log from the hour of startUtc to that of endUtc.
    ''' </summary>
    Friend Function ReadHourStartTimes(startUtc As Date, endUtc As Date) As HashSet(Of Date)
        ' A set, so ImportLogAsync can check in constant time whether an hour is already in the
        ' log. No errors are caught here; they go to the caller.
        Dim result As New HashSet(Of Date)
        Using connection As SqlConnection = _Database.GetNewDbConnection(),
              command As New SqlCommand("SELECT [HourStartDateTimeUtc] FROM [LogHours] WHERE [StationId] = @StationId AND [HourStartDateTimeUtc] BETWEEN @Start AND @End", connection)
            command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
            ' Only the start is rounded down. The end stays raw, so this finds the same hours that
            ' GetHours lists for the same two times.
            command.Parameters.AddWithValue("@Start", GetSequenceWithHourStartIndex(startUtc).HourStartDateTimeUtc)
            command.Parameters.AddWithValue("@End", endUtc)
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    result.Add(Date.SpecifyKind(reader.GetDateTime(0), DateTimeKind.Utc))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Puts the hour in the log with these items, in this order, in place of what it held.
    ''' </summary>
    Friend Sub WriteHour(hourUtc As Date, items As IEnumerable(Of LogItem), advertsMerged As Boolean)
        ' Everything happens in one transaction, committed only at the end. If any step throws,
        ' disposing the uncommitted transaction rolls it back, and the hour keeps what it held
        ' before.
        Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
            ' Deleting the hour's row and items first makes writing an existing hour a
            ' replacement, not an addition beside the old items.
            DeleteHours(connection, transaction, hourUtc, hourUtc)
            Using command As New SqlCommand("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (@StationId, @HourStartDateTimeUtc, @AdvertsMerged)", connection, transaction)
                command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
                command.Parameters.AddWithValue("@HourStartDateTimeUtc", hourUtc)
                command.Parameters.AddWithValue("@AdvertsMerged", advertsMerged)
                command.ExecuteNonQuery()
            End Using
            ' Items are renumbered from index 0 in the order given. For example, three items for
            ' 14:00 get indexes 0, 1 and 2 of that hour, whatever sequences they carried before.
            Dim index As Integer = 0
            For Each item As LogItem In items
                ' This writes the new place back into the caller's LogItem objects. After the
                ' call, the passed items carry the sequences they now have in the log.
                item.ItemSequence = New LogItemSequence(hourUtc, index)
                index += 1
                Using command As New SqlCommand("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) " &
                                                "VALUES (@StationId, @ItemSequence, @ItemType, @ItemStatus, @MediaId, @ItemTitle, @ReferenceDateTimeUtc)", connection, transaction)
                    command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
                    command.Parameters.AddWithValue("@ItemSequence", item.ItemSequence.Value)
                    command.Parameters.AddWithValue("@ItemType", CInt(item.ItemType))
                    command.Parameters.AddWithValue("@ItemStatus", CInt(item.ItemStatus))
                    command.Parameters.AddWithValue("@MediaId", item.MediaId)
                    command.Parameters.AddWithValue("@ItemTitle", item.ItemTitle)
                    command.Parameters.AddWithValue("@ReferenceDateTimeUtc", item.ReferenceDateTimeUtc)
                    command.ExecuteNonQuery()
                End Using
            Next
            ' Only after this Commit do the delete and all inserts become visible.
            transaction.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Takes the caller's connection and transaction, so the deletes join WriteHour's or
    ''' DeleteHoursAsync's single transaction. Items are removed first, then their hour rows.
    ''' </summary>
    Private Sub DeleteHours(connection As SqlConnection, transaction As SqlTransaction, startUtc As Date, endUtc As Date)
        Using command As New SqlCommand("DELETE FROM [LogItems] WHERE [StationId] = @StationId AND [ItemSequence] BETWEEN @FromSequence AND @ToSequence", connection, transaction)
            command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
            ' The range runs from index 0 of the start hour to the last index of the end hour,
            ' which covers every item of each hour in between.
            command.Parameters.AddWithValue("@FromSequence", GetSequenceWithHourStartIndex(startUtc).Value)
            command.Parameters.AddWithValue("@ToSequence", GetSequenceWithLastIndex(endUtc).Value)
            command.ExecuteNonQuery()
        End Using
        Using command As New SqlCommand("DELETE FROM [LogHours] WHERE [StationId] = @StationId AND [HourStartDateTimeUtc] BETWEEN @Start AND @End", connection, transaction)
            command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
            ' Hour rows whose start lies between the start hour and the unrounded endUtc are
            ' removed. For an endUtc of 12:30, the 12:00 row qualifies, matching the item range
            ' above.
            command.Parameters.AddWithValue("@Start", GetSequenceWithHourStartIndex(startUtc).HourStartDateTimeUtc)
            command.Parameters.AddWithValue("@End", endUtc)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The log's hours from the hour of fromUtc to that of toUtc; Nothing when they can't be read
    ''' (or the token was cancelled first).
    ''' </summary>
    Public Async Function ReadHourStartItemsAsync(fromUtc As Date, toUtc As Date, token As Threading.CancellationToken, silent As Boolean) As Task(Of List(Of ILog.HourStartItem))
        ' The token only stops the task before it starts. Once ReadHourStartItems is running, the
        ' query completes. A cancellation gives Nothing without a report.
        Try
            Return Await Task.Run(Function() ReadHourStartItems(fromUtc, toUtc), token)
        Catch ex As OperationCanceledException
            Return Nothing
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError("reading log hours", ex, silent)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Results are ordered by hour. Errors are not caught here; ReadHourStartItemsAsync,
    ''' ReadHourStartItem, AddHour and RemoveAdvertsAsync each handle them.
    ''' </summary>
    Friend Function ReadHourStartItems(fromUtc As Date, toUtc As Date) As List(Of ILog.HourStartItem)
        Dim result As New List(Of ILog.HourStartItem)
        Using connection As SqlConnection = _Database.GetNewDbConnection(),
              command As New SqlCommand("SELECT [HourStartDateTimeUtc], [AdvertsMerged] FROM [LogHours] WHERE [StationId] = @StationId AND [HourStartDateTimeUtc] BETWEEN @Start AND @End ORDER BY [HourStartDateTimeUtc]", connection)
            command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
            command.Parameters.AddWithValue("@Start", GetSequenceWithHourStartIndex(fromUtc).HourStartDateTimeUtc)
            command.Parameters.AddWithValue("@End", toUtc)
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    result.Add(New ILog.HourStartItem With {.HourStartDateTimeUtc = Date.SpecifyKind(reader.GetDateTime(0), DateTimeKind.Utc), .AdvertsMerged = reader.GetBoolean(1)})
                End While
            End Using
        End Using
        Return result
    End Function

    Public Function ReadHourStartItem(sequenceBase As Integer, silent As Boolean) As ILog.HourStartItem Implements ILog.ReadHourStartItem
        ' The sequence base at index 0 gives the start of its hour, which is then looked up like a
        ' time.
        Return ReadHourStartItem(New LogItemSequence(sequenceBase, 0).HourStartDateTimeUtc, silent)
    End Function

    Public Function ReadHourStartItem(hourUtc As Date, silent As Boolean) As ILog.HourStartItem Implements ILog.ReadHourStartItem
        ' A time anywhere inside the hour is rounded to the hour's start, so it matches the stored
        ' [HourStartDateTimeUtc]. FirstOrDefault gives the default when the hour is not in the
        ' log.
        hourUtc = GetSequenceWithHourStartIndex(hourUtc).HourStartDateTimeUtc
        Try
            Return ReadHourStartItems(hourUtc, hourUtc).FirstOrDefault()
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"reading the log hour {hourUtc:o}", ex, silent)
            Return Nothing
        End Try
    End Function

    Public Function ReadFirstItemSequenceAfterTime(timeUtc As Date) As LogItemSequence Implements ILog.ReadFirstItemSequenceAfterTime
        ' The item taken is the first in log order whose reference time is at or after timeUtc,
        ' which need not be the item with the earliest such time. An empty sequence is returned
        ' when there is none.
        Return ReadSequence("SELECT TOP 1 [ItemSequence] FROM [LogItems] WHERE [StationId] = @StationId AND [ReferenceDateTimeUtc] >= @Value ORDER BY [ItemSequence]", timeUtc)
    End Function

    ''' <summary>
    ''' The new item has no place in the log yet. Its ItemSequence stays at its default until
    ''' WriteHour numbers it. Every media item is made a Music item with status Ok.
    ''' </summary>
    Public Function GetNewLogItemFromMediaItem(mediaItem As MyriadMediaEngineCore5.MediaItem) As LogItem Implements ILog.GetNewLogItemFromMediaItem
        If mediaItem Is Nothing Then Return Nothing
        Return New LogItem With {.ItemType = MyriadItemTypes.Music, .ItemStatus = LogItemStatusEnum.Ok, .MediaId = mediaItem.MediaId, .ItemTitle = mediaItem.ItemTitle, .MediaItem = mediaItem}
    End Function

    Public Function ReadItemSequence(reference As Long) As LogItemSequence Implements ILog.ReadItemSequence
        ' The reference is used as the sequence value itself. The query gives back the same
        ' sequence when that item exists for this station, and an empty one otherwise.
        Return ReadSequence("SELECT [ItemSequence] FROM [LogItems] WHERE [StationId] = @StationId AND [ItemSequence] = @Value", reference)
    End Function

    ''' <summary>
    ''' The sequence that the query (on @StationId and @Value) gives; empty when none, or when it
    ''' can't be read.
    ''' </summary>
    Private Function ReadSequence(sql As String, value As Object) As LogItemSequence
        Try
            Using connection As SqlConnection = _Database.GetNewDbConnection(), command As New SqlCommand(sql, connection)
                command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
                command.Parameters.AddWithValue("@Value", value)
                ' ExecuteScalar gives Nothing when no row matches, which becomes an empty
                ' LogItemSequence.
                Dim result As Object = command.ExecuteScalar()
                Return If(result Is Nothing, New LogItemSequence, New LogItemSequence(CLng(result)))
            End Using
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ' The error is reported silently, and the same empty sequence is returned as for "not
            ' found", so callers cannot tell the two apart.
            ReportError("reading a log item's place", ex, True)
            Return New LogItemSequence
        End Try
    End Function

#End Region

#Region "actions"

    ''' <summary>
    ''' Imports the hours from the start hour to the end hour that the main log file holds.
    ''' Returns False when the file or the log can't be read or written.
    ''' </summary>
    Public Async Function ImportLogAsync(p As ImportLogParams) As Task(Of Boolean)
        ' The whole import runs on a thread-pool thread. Errors are reported, never shown as
        ' exceptions, and the caller sees only True or False.
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, StationSettings.MainLogs.FilePath)
                p.Progress?.AddAction($"Importing '{IO.Path.GetFileName(StationSettings.MainLogs.FilePath)}'")
                Try
                    ' The whole main log file is read once. Its items are grouped by the hour of
                    ' their own sequence, so each hour's items can be looked up by that hour's
                    ' start time.
                    Dim fileHours = ScheduledLogFile.ReadLogItemsFromFile(StationSettings.MainLogs.FilePath).ToLookup(Function(i) i.ItemSequence.HourStartDateTimeUtc)
                    ' The hours already in the log are read once, before the loop, for the
                    ' OverwriteExisting check.
                    Dim existing As HashSet(Of Date) = ReadHourStartTimes(p.StartDateUtc, p.EndDateUtc)
                    Dim hours As List(Of Date) = GetHours(p.StartDateUtc, p.EndDateUtc)
                    For i As Integer = 0 To hours.Count - 1
                        ' Worked example with OverwriteExisting False: 10:00 is in both the file
                        ' and the log, so it is skipped. 11:00 is only in the file, so it is
                        ' written. 12:00 is not in the file, so it is left as it is, even with
                        ' OverwriteExisting.
                        If fileHours.Contains(hours(i)) AndAlso (p.OverwriteExisting OrElse Not existing.Contains(hours(i))) Then
                            ' Each hour gets its own transaction, so an error partway through
                            ' leaves the earlier hours imported. Main-log hours are stored as not
                            ' merged.
                            WriteHour(hours(i), fileHours(hours(i)), False)
                        End If
                        ' Progress is updated once per hour in the range, written or not. For 3
                        ' hours it moves through about 33, 67 and 100. With no hours, the loop
                        ' never runs and nothing divides by zero.
                        If p.Progress IsNot Nothing Then p.Progress.CurrentActionProgress = (i + 1) * 100 / hours.Count
                    Next
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse
                                           TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is FormatException
                    ReportError("importing the main log", ex)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                ExitMethod2(DbCoreShared.DebugMode, "imported")
                Return True
            End Function)
    End Function

    ''' <summary>
    ''' Puts the adverts of the advert log file into the breaks of the hours in the log: the
    ''' adverts that share a reference time (a break) take the place of the log's advert items
    ''' with that time (the break's slot). Breaks without a slot in the log are left out; breaks
    ''' already holding adverts are replaced only with OverWriteExistingBreaks.
    ''' </summary>
    Public Async Function MergeAdvertLogAsync(p As MergeAdvertLogsParams) As Task(Of MergeAdvertLogResults)
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, StationSettings.AdvertLogs.FilePath)
                Dim result As New MergeAdvertLogResults
                p.Progress?.AddAction($"Merging '{IO.Path.GetFileName(StationSettings.AdvertLogs.FilePath)}'")
                Try
                    ' Only advert items whose reference time lies between the start hour and the
                    ' unrounded end are kept. Adverts sharing one reference time form one break.
                    Dim breaks = ScheduledLogFile.ReadLogItemsFromFile(StationSettings.AdvertLogs.FilePath).
                        Where(Function(i) i.ItemType = MyriadItemTypes.Advert AndAlso i.ReferenceDateTimeUtc >= GetSequenceWithHourStartIndex(p.StartDateUtc).HourStartDateTimeUtc AndAlso i.ReferenceDateTimeUtc <= p.EndDateUtc).
                        GroupBy(Function(i) i.ReferenceDateTimeUtc).ToList()
                    result.TotalBreaksFound = breaks.Count
                    ' Breaks are grouped by the hour they fall in, so each log hour is read,
                    ' changed and written once, however many breaks it has.
                    Dim hours = breaks.GroupBy(Function(b) GetSequenceWithHourStartIndex(b.Key).HourStartDateTimeUtc).ToList()
                    For h As Integer = 0 To hours.Count - 1
                        Dim hourUtc As Date = hours(h).Key
                        Dim items As LogItems = ReadItems(GetSequenceWithHourStartIndex(hourUtc), GetSequenceWithLastIndex(hourUtc), LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", p.SilentMode)
                        ' A hour that cannot be read stops the whole merge through the catch
                        ' below. Hours already written stay merged.
                        If items Is Nothing Then Throw New InvalidOperationException($"The log hour {hourUtc:o} could not be read")
                        Dim merged As Integer = 0
                        For Each break In hours(h)
                            ' The slot is the set of the log's advert items with exactly the
                            ' break's reference time. A break with no such item has no slot.
                            Dim slot = items.Where(Function(i) i.ItemType = MyriadItemTypes.Advert AndAlso i.ReferenceDateTimeUtc = break.Key).ToList()
                            ' Worked example: a slot holding only a NoMedia placeholder is filled.
                            ' A slot holding an Ok advert is kept, unless OverWriteExistingBreaks
                            ' is set, in which case it is replaced.
                            If slot.Count = 0 OrElse (slot.Any(Function(i) i.ItemStatus = LogItemStatusEnum.Ok) AndAlso Not p.OverWriteExistingBreaks) Then Continue For
                            ' The index is taken before removal. Every removed item sits at or
                            ' after the slot's first item, so the index still points to where that
                            ' first item stood.
                            Dim index As Integer = items.IndexOf(slot.First())
                            ' The break's adverts go where the slot began. The rest of the hour
                            ' keeps its order.
                            items.RemoveAll(Function(i) slot.Contains(i))
                            items.InsertRange(index, break)
                            merged += break.Count()
                        Next
                        ' Only hours in which a break actually changed are rewritten, and those
                        ' are marked as merged.
                        If merged > 0 Then
                            WriteHour(hourUtc, items, True)
                            result.TotalAdvertsMerged += merged
                        End If
                        If p.Progress IsNot Nothing Then p.Progress.CurrentActionProgress = (h + 1) * 100 / hours.Count
                    Next
                    ' Reached only when every hour finished. On an error, Success stays False, and
                    ' the result still carries the counts gathered so far.
                    result.Success = True
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException OrElse
                                           TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is FormatException
                    ReportError("merging the advert log", ex, p.SilentMode)
                End Try
                ExitMethod2(DbCoreShared.DebugMode, $"{result.TotalAdvertsMerged} adverts in {result.TotalBreaksFound} breaks")
                Return result
            End Function)
    End Function

    ''' <summary>
    ''' Removes the hours from the start hour to the end hour, with their items.
    ''' </summary>
    Public Async Function DeleteHoursAsync(p As DeleteHoursParams) As Task(Of Boolean)
        ' Unlike the import and merge, the whole range is removed in one transaction, so it is
        ' removed completely or not at all.
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, $"{p.StartDateUtc:o} to {p.EndDateUtc:o}")
                p.Progress?.AddAction($"Removing hours {p.StartDateUtc.ToLocalTime:g} to {p.EndDateUtc.ToLocalTime:g}")
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(), transaction As SqlTransaction = connection.BeginTransaction()
                        DeleteHours(connection, transaction, p.StartDateUtc, p.EndDateUtc)
                        transaction.Commit()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError("removing log hours", ex, p.SilentMode)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                ' Progress jumps straight to 100, and only on success, since the delete is a
                ' single step.
                If p.Progress IsNot Nothing Then p.Progress.CurrentActionProgress = 100
                ' The action is recorded only when the database is a MyriadDatabase. The station
                ' is written through StationInfo's text form.
                TryCast(_Database, MyriadDatabase)?.LogAction(MyriadDatabase.LogActionEnum.LogHoursRemoved, $"Station {StationInfo}: {p.StartDateUtc:u} to {p.EndDateUtc:u}")
                ExitMethod2(DbCoreShared.DebugMode, "removed")
                Return True
            End Function)
    End Function

    ''' <summary>
    ''' Removes the hour that hourUtc falls in, with its items (DeleteHoursAsync for one hour).
    ''' </summary>
    Public Function DeleteHourAsync(hourUtc As Date, silent As Boolean) As Task(Of Boolean)
        ' Start and end are the same time, so the range covers only the hour that hourUtc falls
        ' in. Progress is Nothing.
        Return DeleteHoursAsync(New DeleteHoursParams With {.StartDateUtc = hourUtc, .EndDateUtc = hourUtc, .SilentMode = silent})
    End Function

    ''' <summary>
    ''' Takes the merged adverts out of the breaks of the hours from the hour of startDateUtc to
    ''' that of endDateUtc. With leaveEmptyBreaks each break (the adverts that share a reference
    ''' time) becomes one empty NoMedia slot again, for MergeAdvertLogAsync to fill; without, its
    ''' adverts go altogether. The hours are marked as not merged. False when the log can't be
    ''' read or written.
    ''' </summary>
    Public Function RemoveAdvertsAsync(startDateUtc As Date, endDateUtc As Date, leaveEmptyBreaks As Boolean, progress As ProgressClass, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, $"{startDateUtc:o} to {endDateUtc:o}")
                progress?.AddAction($"Removing adverts {startDateUtc.ToLocalTime:g} to {endDateUtc.ToLocalTime:g}")
                Try
                    ' Only hours present in [LogHours] are visited. Hours missing from the log are
                    ' not created.
                    Dim hours As List(Of ILog.HourStartItem) = ReadHourStartItems(startDateUtc, endDateUtc)
                    For h As Integer = 0 To hours.Count - 1
                        Dim hourUtc As Date = hours(h).HourStartDateTimeUtc
                        ' Each hour is read on its own and, below, rewritten in its own
                        ' transaction, so an error leaves the earlier hours already changed.
                        Dim items As LogItems = ReadItems(GetSequenceWithHourStartIndex(hourUtc), GetSequenceWithLastIndex(hourUtc), LogItem.AdditionalInfoEnum.All, "", silent)
                        If items Is Nothing Then Throw New InvalidOperationException($"The log hour {hourUtc:o} could not be read")
                        Dim kept As New List(Of LogItem)
                        For Each item As LogItem In items
                            If item.ItemType <> MyriadItemTypes.Advert Then
                                kept.Add(item)
                            ElseIf leaveEmptyBreaks AndAlso Not kept.Any(Function(k) k.ItemType = MyriadItemTypes.Advert AndAlso k.ReferenceDateTimeUtc = item.ReferenceDateTimeUtc) Then
                                kept.Add(New LogItem With {.ItemType = MyriadItemTypes.Advert, .ItemStatus = LogItemStatusEnum.NoMedia, .ReferenceDateTimeUtc = item.ReferenceDateTimeUtc})
                            End If
                        Next
                        ' Every visited hour is rewritten, even one with no adverts, and each is
                        ' marked as not merged. WriteHour then renumbers the kept items from index
                        ' 0.
                        WriteHour(hourUtc, kept, False)
                        ' Progress is updated once per visited hour.
                        If progress IsNot Nothing Then progress.CurrentActionProgress = (h + 1) * 100 / hours.Count
                    Next
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError("removing adverts from the log", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                ExitMethod2(DbCoreShared.DebugMode, "removed")
                Return True
            End Function)
    End Function

    Public Function AddHour(hourUtc As Date, items As LogItems, overwriteExisting As Boolean, reason As String, logAction As Boolean, silent As Boolean) As Boolean Implements ILog.AddHour
        EnterMethod2(DbCoreShared.DebugMode, $"{hourUtc:o}, {items.Count} items: {reason}")
        ' Any time inside the hour is rounded to the hour's start before the existence check and
        ' the write.
        hourUtc = GetSequenceWithHourStartIndex(hourUtc).HourStartDateTimeUtc
        Try
            ' Without overwriteExisting, an hour already in the log is left untouched, and the
            ' call returns False without a report.
            If Not overwriteExisting AndAlso ReadHourStartItems(hourUtc, hourUtc).Count > 0 Then
                ExitMethod2(DbCoreShared.DebugMode, "the hour is in the log")
                Return False
            End If
            ' The hour is marked as merged when any of its adverts has status Ok. Placeholders
            ' alone leave it unmerged.
            WriteHour(hourUtc, items, items.Any(Function(i) i.ItemType = MyriadItemTypes.Advert AndAlso i.ItemStatus = LogItemStatusEnum.Ok))
        Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
            ReportError($"adding the log hour {hourUtc:o}", ex, silent)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        ' The action is recorded only after a successful write, when logAction is set and the
        ' database is a MyriadDatabase.
        If logAction Then TryCast(_Database, MyriadDatabase)?.LogAction(MyriadDatabase.LogActionEnum.LogHourAdded, $"Station {StationInfo}: {hourUtc:u}: {reason}")
        ExitMethod2(DbCoreShared.DebugMode, "added")
        Return True
    End Function

#End Region

#Region "playout"

    ''' <summary>
    ''' The items from one sequence to another, in log order (ReadItems); Nothing when they can't
    ''' be read.
    ''' </summary>
    Public Function ReadDisplayItemsAsync(fromSequence As LogItemSequence, toSequence As LogItemSequence, silent As Boolean) As Task(Of ReadDisplayItemsResult)
        Return Task.Run(
            Function()
                Dim items As LogItems = ReadItems(fromSequence, toSequence, LogItem.AdditionalInfoEnum.All, "", silent)
                ' The task's result is Nothing when the items cannot be read; ReadItems has
                ' already reported the error.
                Return If(items Is Nothing, Nothing, New ReadDisplayItemsResult With {.LogItems = items})
            End Function)
    End Function

    ''' <summary>
    ''' The items of the hours from one sequence base to another, in log order. With
    ''' populateMissingSequences each hour without items gives one empty (NoMedia) item at its
    ''' start, so every hour shows. Nothing when they can't be read.
    ''' </summary>
    Public Function ReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean, silent As Boolean) As Task(Of LogItems)
        Return Task.Run(
            Function()
                ' The range runs from index 0 of the first hour to the last index of the final
                ' hour, so every item of those hours is read.
                Dim items As LogItems = ReadItems(New LogItemSequence(startSequenceBase, 0), New LogItemSequence(endSequenceBase, SequenceLastHourIndex), LogItem.AdditionalInfoEnum.All, "", silent)
                ' Without populateMissingSequences, the items are returned exactly as ReadItems
                ' gave them, or Nothing on failure.
                If items Is Nothing OrElse Not populateMissingSequences Then Return items
                Dim result As New LogItems
                ' Worked example: bases 100 to 102 with items only in 100 and 102. Hour 101 gets a
                ' single NoMedia item at index 0, timed at the hour's start. The result stays in
                ' log order.
                For sequenceBase As Integer = startSequenceBase To endSequenceBase
                    Dim hourItems As List(Of LogItem) = items.Where(Function(i) i.ItemSequence.SequenceBase = sequenceBase).ToList()
                    If hourItems.Count = 0 Then
                        Dim hourStart As New LogItemSequence(sequenceBase, 0)
                        hourItems.Add(New LogItem With {.ItemSequence = hourStart, .ItemStatus = LogItemStatusEnum.NoMedia, .ReferenceDateTimeUtc = hourStart.HourStartDateTimeUtc})
                    End If
                    result.AddRange(hourItems)
                Next
                Return result
            End Function)
    End Function

    ''' <summary>
    ''' Sets how the item at that place leads into the next one ([LogItems].[ChainType]), and
    ''' tells ItemChangedEvent. False when it can't be written.
    ''' </summary>
    Public Function SetItemChainTypeAsync(itemSequence As LogItemSequence, chainType As LogItemChainTypeEnum, silent As Boolean) As Task(Of Boolean)
        Return Task.Run(
            Function()
                ' Traces the item's sequence and the new chain type.
                EnterMethod2(DbCoreShared.DebugMode, $"{itemSequence.Value}: {chainType}")
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("UPDATE [LogItems] SET [ChainType] = @ChainType WHERE [StationId] = @StationId AND [ItemSequence] = @ItemSequence", connection)
                        command.Parameters.AddWithValue("@ChainType", CInt(chainType))
                        command.Parameters.AddWithValue("@StationId", StationInfo.StationId)
                        command.Parameters.AddWithValue("@ItemSequence", itemSequence.Value)
                        ' The update is keyed by station and sequence, so it touches at most the
                        ' one item at that place.
                        command.ExecuteNonQuery()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError("setting a log item's chain type", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                End Try
                ' The event carries the item's Reference and the new chain type. It is raised only
                ' after the update ran without an error.
                RaiseEvent ItemChangedEvent(Me, itemSequence.Reference, ILog.ItemChangeTypeEnum.ChainType, chainType)
                ExitMethod2(DbCoreShared.DebugMode, "set")
                Return True
            End Function)
    End Function

    Public Function WriteBillboardFileAsync(items As LogItems) As Task(Of Boolean) Implements ILog.WriteBillboardFileAsync
        ' The path comes from the station's settings. An empty or blank path means no billboard
        ' file is wanted.
        Dim filePath As String = StationSettings.StringSetting("Billboard.FilePath", "")
        ' The lines are built on the caller's thread, before Task.Run, so they reflect the items
        ' as they are at the call. Each line holds the ISO 8601 round-trip time, the media id and
        ' the title, separated by tabs.
        Dim lines As List(Of String) = items.Select(Function(i) $"{i.ReferenceDateTimeUtc:o}{vbTab}{i.MediaId}{vbTab}{i.ItemTitle}").ToList()
        Return Task.Run(
            Function()
                ' With no path configured, the call succeeds without writing anything.
                If String.IsNullOrWhiteSpace(filePath) Then Return True
                Try
                    IO.File.WriteAllLines(filePath, lines)
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' The error is reported silently, and the caller sees only False.
                    ReportError($"writing the billboard file '{filePath}'", ex, True)
                    Return False
                End Try
                Return True
            End Function)
    End Function

#End Region

End Class

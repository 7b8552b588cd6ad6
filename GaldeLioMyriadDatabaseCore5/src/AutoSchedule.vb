''' <summary>
''' Schedules a station's log: each hour of a range that is not in the log yet is filled from the
''' station's schedule ([ScheduleItems]) for that hour of the (local) day.
''' </summary>
Public Class AutoSchedule

    Private ReadOnly _Database As MyriadDatabaseBase
    Private ReadOnly _StationId As Integer

    Public Sub New(database As MyriadDatabaseBase, stationId As Integer)
        _Database = database
        _StationId = stationId
    End Sub

    Public Class AutoScheduleParams

        ''' <summary>
        ''' manualSchedule (Manual): a user asked for the hours; PlayoutStart: the playout program schedules
        ''' the hours ahead of the one playing, and merges the station's advert log into them.
        ''' </summary>
        Public Enum ReasonEnum
            manualSchedule
            Manual = manualSchedule
            PlayoutStart
        End Enum

        Public Sub New(sender As Object, fromDateTimeUtc As Date, toDateTimeUtc As Date, reason As ReasonEnum, Optional appCallback As IAppCallback = Nothing)
            Me.Sender = sender
            Me.FromDateTimeUtc = fromDateTimeUtc
            Me.ToDateTimeUtc = toDateTimeUtc
            Me.Reason = reason
            Me.AppCallback = appCallback
        End Sub

        Public ReadOnly Property Sender As Object
        Public ReadOnly Property FromDateTimeUtc As Date
        Public ReadOnly Property ToDateTimeUtc As Date
        Public ReadOnly Property Reason As ReasonEnum
        ''' <summary>
        ''' Asked for the progress display, when set and Progress is not.
        ''' </summary>
        Public Property AppCallback As IAppCallback
        ''' <summary>
        ''' The progress display to report to, when set.
        ''' </summary>
        Public Property Progress As ProgressClass
        ''' <summary>
        ''' Errors are logged, not shown.
        ''' </summary>
        Public Property SilentMode As Boolean

    End Class

    ''' <summary>
    ''' The station's schedule, by hour of the day and position.
    ''' </summary>
    Friend Shared Function ReadSchedule(database As MyriadDatabaseBase, stationId As Integer) As List(Of (HourOfDay As Integer, ItemType As MyriadItemTypes, MediaId As Integer, ItemTitle As String, Minute As Integer))
        Dim schedule As New List(Of (HourOfDay As Integer, ItemType As MyriadItemTypes, MediaId As Integer, ItemTitle As String, Minute As Integer))
        Using connection As SqlConnection = database.GetNewDbConnection(),
              command As New SqlCommand("SELECT [HourOfDay], [ItemType], [MediaId], [ItemTitle], [Minute] FROM [ScheduleItems] WHERE [StationId] = @StationId ORDER BY [HourOfDay], [Position]", connection)
            command.Parameters.AddWithValue("@StationId", stationId)
            Using reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    schedule.Add((reader.GetInt32(0), CType(reader.GetInt32(1), MyriadItemTypes), reader.GetInt32(2), reader.GetString(3), reader.GetInt32(4)))
                End While
            End Using
        End Using
        Return schedule
    End Function

    ''' <summary>
    ''' Fills the hours from the one FromDateTimeUtc falls in to the one ToDateTimeUtc falls in.
    ''' Hours already in the log stay as they are. A schedule item without media (MediaId 0) goes
    ''' in as a NoMedia slot, for example an advert break for MergeAdvertLog to fill. For the
    ''' PlayoutStart reason, a station that imports its advert log then has it merged into the
    ''' hours. Returns False when the station's log or schedule can't be read or written.
    ''' </summary>
    Public Async Function AutoScheduleAsync(p As AutoScheduleParams) As Task(Of Boolean)
        Return Await Task.Run(
            Function()
                EnterMethod2(DbCoreShared.DebugMode, $"station {_StationId}, {p.FromDateTimeUtc:o} to {p.ToDateTimeUtc:o}")
                Dim log As MyriadLog = TryCast(_Database.GetSharedPlayoutLog(_StationId, True), MyriadLog)
                If log Is Nothing Then
                    ExitMethod2(DbCoreShared.DebugMode, "no such station")
                    Return False
                End If
                Dim progress As ProgressClass = If(p.Progress, p.AppCallback?.RequestDockedProgressBar(p.Sender, IAppCallback.RequestProgressBarStyleEnum.Default))
                progress?.AddAction($"Scheduling {p.FromDateTimeUtc.ToLocalTime:g} to {p.ToDateTimeUtc.ToLocalTime:g}")
                Try
                    Dim hoursOfDay = ReadSchedule(_Database, _StationId).ToLookup(Function(s) s.HourOfDay)
                    Dim existing As HashSet(Of Date) = log.ReadHourStartTimes(p.FromDateTimeUtc, p.ToDateTimeUtc)
                    Dim hours As List(Of Date) = MyriadLog.GetHours(p.FromDateTimeUtc, p.ToDateTimeUtc)
                    For h As Integer = 0 To hours.Count - 1
                        Dim hourUtc As Date = hours(h)
                        If Not existing.Contains(hourUtc) Then
                            log.WriteHour(hourUtc, hoursOfDay(hourUtc.ToLocalTime().Hour).Select(
                                          Function(s) New LogItem With {.ItemType = s.ItemType, .MediaId = s.MediaId, .ItemTitle = s.ItemTitle,
                                                                        .ItemStatus = If(s.MediaId = 0, LogItemStatusEnum.NoMedia, LogItemStatusEnum.Ok),
                                                                        .ReferenceDateTimeUtc = hourUtc.AddMinutes(s.Minute)}), False)
                        End If
                        If progress IsNot Nothing Then progress.CurrentActionProgress = (h + 1) * 100 / hours.Count
                    Next
                    If p.Reason = AutoScheduleParams.ReasonEnum.PlayoutStart AndAlso log.StationSettings.AdvertLogs.IsImportEnabled AndAlso log.StationSettings.AdvertLogs.HasFilePath AndAlso
                       Not log.MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(p.FromDateTimeUtc, p.ToDateTimeUtc, p.SilentMode, MyriadLog.ImportLogReportingEnum.None, progress)).Result.Success Then
                        ExitMethod2(DbCoreShared.DebugMode, "adverts not merged")
                        Return False
                    End If
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"scheduling station {_StationId}", ex, p.SilentMode)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                Finally
                    If progress IsNot Nothing AndAlso p.Progress Is Nothing Then p.AppCallback.ReleaseDockedProgressBar(p.Sender, progress)
                End Try
                TryCast(_Database, MyriadDatabase)?.LogAction(MyriadDatabase.LogActionEnum.LogScheduled, $"Station {log.StationInfo}: {p.FromDateTimeUtc:u} to {p.ToDateTimeUtc:u}")
                ExitMethod2(DbCoreShared.DebugMode, "scheduled")
                Return True
            End Function)
    End Function

    ''' <summary>
    ''' AutoScheduleAsync, waited for: it runs away from the caller's thread, so a caller on the
    ''' UI thread doesn't hang.
    ''' </summary>
    Public Function AutoSchedule(p As AutoScheduleParams) As Boolean
        Return Task.Run(Function() AutoScheduleAsync(p)).GetAwaiter().GetResult()
    End Function

End Class

''' <summary>
''' Schedules a station's log: each hour of a range that is not in the log yet is filled from the
''' station's schedule ([ScheduleItems]) for that hour of the (local) day.
''' </summary>
Public Class AutoSchedule

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _StationId As Integer

    Public Sub New(database As MyriadDatabase, stationId As Integer)
        _Database = database
        _StationId = stationId
    End Sub

    Public Class AutoScheduleParams

        Public Enum ReasonEnum
            manualSchedule
        End Enum

        Public Sub New(sender As Object, fromDateTimeUtc As Date, toDateTimeUtc As Date, reason As ReasonEnum)
            Me.Sender = sender
            Me.FromDateTimeUtc = fromDateTimeUtc
            Me.ToDateTimeUtc = toDateTimeUtc
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Sender As Object
        Public ReadOnly Property FromDateTimeUtc As Date
        Public ReadOnly Property ToDateTimeUtc As Date
        Public ReadOnly Property Reason As ReasonEnum
        ''' <summary>
        ''' Asked for the progress display, when set.
        ''' </summary>
        Public Property AppCallback As IAppCallback

    End Class

    ''' <summary>
    ''' Fills the hours from the one FromDateTimeUtc falls in to the one ToDateTimeUtc falls in.
    ''' Hours already in the log stay as they are. A schedule item without media (MediaId 0) goes
    ''' in as a NoMedia slot, for example an advert break for MergeAdvertLog to fill. Returns
    ''' False when the station's log or schedule can't be read or written.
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
                Dim progress As ProgressClass = p.AppCallback?.RequestDockedProgressBar(p.Sender, IAppCallback.RequestProgressBarStyleEnum.Default)
                progress?.AddAction($"Scheduling {p.FromDateTimeUtc.ToLocalTime:g} to {p.ToDateTimeUtc.ToLocalTime:g}")
                Try
                    Dim schedule As New List(Of (HourOfDay As Integer, ItemType As MyriadItemTypes, MediaId As Integer, ItemTitle As String, Minute As Integer))
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("SELECT [HourOfDay], [ItemType], [MediaId], [ItemTitle], [Minute] FROM [ScheduleItems] WHERE [StationId] = @StationId ORDER BY [HourOfDay], [Position]", connection)
                        command.Parameters.AddWithValue("@StationId", _StationId)
                        Using reader As SqlDataReader = command.ExecuteReader()
                            While reader.Read()
                                schedule.Add((reader.GetInt32(0), CType(reader.GetInt32(1), MyriadItemTypes), reader.GetInt32(2), reader.GetString(3), reader.GetInt32(4)))
                            End While
                        End Using
                    End Using
                    Dim hoursOfDay = schedule.ToLookup(Function(s) s.HourOfDay)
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
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"scheduling station {_StationId}", ex)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    Return False
                Finally
                    If progress IsNot Nothing Then p.AppCallback.ReleaseDockedProgressBar(p.Sender, progress)
                End Try
                ExitMethod2(DbCoreShared.DebugMode, "scheduled")
                Return True
            End Function)
    End Function

End Class

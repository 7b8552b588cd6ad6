Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The play logs of a database: what the players played, written as the playout program
''' collects them from its media engines and read back by the reports.
''' </summary>
Public Interface IPlayLog

    ''' <summary>
    ''' Which play logs a report reads: those started from StartDateTimeUtc to EndDateTimeUtc,
    ''' of media up to EndMediaId, at a station and location (-1: any), only those played while
    ''' the location controlled the station on air (OnAirOnly), with or without the previews,
    ''' and of one content type when UseItemType.
    ''' </summary>
    Class ReadDisplayItemsParams
        ''' <summary>
        ''' Today's local midnight converted to UTC; for example, at UTC+2 the default start is
        ''' 22:00 UTC on the previous day.
        ''' </summary>
        Public Property StartDateTimeUtc As Date = Date.Today.ToUniversalTime()
        ''' <summary>
        ''' This is one second before the next local midnight, in UTC. The query's BETWEEN includes
        ''' both ends, so the default range covers the whole local day up to 23:59:59.
        ''' </summary>
        Public Property EndDateTimeUtc As Date = Date.Today.AddDays(1).AddSeconds(-1).ToUniversalTime()
        Public Property EndMediaId As Integer = Integer.MaxValue
        Public Property StationId As Integer = -1
        Public Property LocationId As Integer = -1
        ''' <summary>
        ''' When True, only rows whose OnAirMode has bit 1 set are kept.
        ''' </summary>
        Public Property OnAirOnly As Boolean
        Public Property IncludePreviews As Boolean
        Public Property UseItemType As Boolean
        ''' <summary>
        ''' Only compared with the ContentType column when UseItemType is True.
        ''' </summary>
        Public Property ItemType As MediaItem.ContentTypesEnum
    End Class

    ''' <summary>
    ''' Keeps the play log; False when it can't be written.
    ''' </summary>
    Function AddPlayLogAsync(log As PlayLogItem, silent As Boolean) As Task(Of Boolean)

    ''' <summary>
    ''' The play logs that the parameters select, in the order they started, with the names of
    ''' their station and location, their item as the database keeps it (with the title and content
    ''' type it was played with) and its first artist; Nothing when they can't be read.
    ''' </summary>
    Function ReadDisplayItemsAsync(p As ReadDisplayItemsParams, silent As Boolean) As Task(Of List(Of PlayLogItemViewModel))

End Interface

''' <summary>
''' The play logs kept in the database's [PlayLogs].
''' </summary>
Friend Class MyriadPlayLog
    Implements IPlayLog

    ''' <summary>
    ''' The source of connections. Each call opens its own connection and disposes it before
    ''' returning.
    ''' </summary>
    Private ReadOnly _Database As MyriadDatabaseBase

    Friend Sub New(database As MyriadDatabaseBase)
        _Database = database
    End Sub

    ''' <summary>
    ''' Runs the insert on a thread-pool thread. Only SqlException and InvalidOperationException are
    ''' turned into False. Any other exception faults the returned task.
    ''' </summary>
    Public Async Function AddPlayLogAsync(log As PlayLogItem, silent As Boolean) As Task(Of Boolean) Implements IPlayLog.AddPlayLogAsync
        Return Await Task.Run(
            Function()
                Try
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("INSERT INTO [PlayLogs] ([MediaId], [ItemTitle], [ContentType], [PlayerNumber], [StartDateTimeUtc], [PlayedDuration], [PreviewMode], [StationId], [PlayedLocationId], [MyriadLoginName], [HardwareState], [OnAirMode], [PlayMode], [ExtSchedulerReference]) " &
                                                    "VALUES (@MediaId, @ItemTitle, @ContentType, @PlayerNumber, @StartDateTimeUtc, @PlayedDuration, @PreviewMode, @StationId, @PlayedLocationId, @MyriadLoginName, @HardwareState, @OnAirMode, @PlayMode, @ExtSchedulerReference)", connection)
                        With command.Parameters
                            .AddWithValue("@MediaId", log.MediaId)
                            ' The title and content type stored are those of the item as it was
                            ' played. ReadDisplayItemsAsync later lays them over the item's
                            ' current data. Without a MediaItem, the row gets an empty title and
                            ' Audio.
                            .AddWithValue("@ItemTitle", If(log.MediaItem?.ItemTitle, ""))
                            .AddWithValue("@ContentType", CInt(If(log.MediaItem?.ContentType, MediaItem.ContentTypesEnum.Audio)))
                            .AddWithValue("@PlayerNumber", log.PlayerNumber)
                            .AddWithValue("@StartDateTimeUtc", log.StartDateTimeUtc)
                            ' The duration is stored as ticks (100 ns each) and read back with
                            ' GetInt64 and TimeSpan.FromTicks. For example, 3 minutes is
                            ' 1,800,000,000 ticks.
                            .AddWithValue("@PlayedDuration", log.PlayedDuration.Ticks)
                            .AddWithValue("@PreviewMode", log.PreviewMode)
                            .AddWithValue("@StationId", log.StationId)
                            .AddWithValue("@PlayedLocationId", log.PlayedLocationId)
                            ' Nothing is stored as an empty string. The reader can then call
                            ' GetString on this column and the other string columns without
                            ' checking for DBNull, for rows written here.
                            .AddWithValue("@MyriadLoginName", If(log.MyriadLoginName, ""))
                            .AddWithValue("@HardwareState", If(log.HardwareState, ""))
                            ' Enums are stored as their integer values and cast back with CType
                            ' when read.
                            .AddWithValue("@OnAirMode", CInt(log.OnAirMode))
                            .AddWithValue("@PlayMode", CInt(log.PlayMode))
                            .AddWithValue("@ExtSchedulerReference", If(log.ExtSchedulerReference, ""))
                        End With
                        command.ExecuteNonQuery()
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                    ReportError($"writing the play log of media item {log.MediaId}", ex, silent)
                    Return False
                End Try
                ' Reached only after ExecuteNonQuery returns without one of the caught exceptions.
                Return True
            End Function)
    End Function

    Public Async Function ReadDisplayItemsAsync(p As IPlayLog.ReadDisplayItemsParams, silent As Boolean) As Task(Of List(Of PlayLogItemViewModel)) Implements IPlayLog.ReadDisplayItemsAsync
        Return Await Task.Run(
            Function()
                ' Both return paths below call ExitMethod2 to close this entry. An exception that
                ' isn't caught skips it.
                EnterMethod2(DbCoreShared.DebugMode, $"{p.StartDateTimeUtc:o} to {p.EndDateTimeUtc:o}")
                Dim result As New List(Of PlayLogItemViewModel)
                Try
                    ' The LEFT JOINs keep logs whose station, location or media row no longer
                    ' exists. Their names then read as DBNull and become empty strings, and a
                    ' missing ItemData leaves a bare item. Ordering by Reference after
                    ' StartDateTimeUtc fixes the order of logs that started at the same time. The
                    ' column ordinals used below follow this SELECT list.
                    Using connection As SqlConnection = _Database.GetNewDbConnection(),
                          command As New SqlCommand("SELECT [PlayLogs].[MediaId], [PlayLogs].[ItemTitle], [ContentType], [PlayerNumber], [StartDateTimeUtc], [PlayedDuration], [PreviewMode], [PlayLogs].[StationId], " &
                                                    "[PlayedLocationId], [MyriadLoginName], [HardwareState], [OnAirMode], [StationName], [LocationName], [ComputerName], [Reference], [PlayMode], [ExtSchedulerReference], [ItemData] FROM [PlayLogs] " &
                                                    "LEFT JOIN [Stations] ON [Stations].[StationId] = [PlayLogs].[StationId] LEFT JOIN [Locations] ON [Locations].[LocationId] = [PlayLogs].[PlayedLocationId] " &
                                                    "LEFT JOIN [Media] ON [Media].[MediaId] = [PlayLogs].[MediaId] " &
                                                    "WHERE [StartDateTimeUtc] BETWEEN @Start AND @End AND [PlayLogs].[MediaId] <= @EndMediaId " &
                                                    "AND (@StationId = -1 OR [PlayLogs].[StationId] = @StationId) AND (@LocationId = -1 OR [PlayedLocationId] = @LocationId) " &
                                                    "AND (@OnAirOnly = 0 OR ([OnAirMode] & 1) <> 0) AND (@IncludePreviews = 1 OR [PreviewMode] = 0) " &
                                                    "AND (@UseItemType = 0 OR [ContentType] = @ItemType) ORDER BY [StartDateTimeUtc], [Reference]", connection)
                        With command.Parameters
                            .AddWithValue("@Start", p.StartDateTimeUtc)
                            .AddWithValue("@End", p.EndDateTimeUtc)
                            .AddWithValue("@EndMediaId", p.EndMediaId)
                            .AddWithValue("@StationId", p.StationId)
                            .AddWithValue("@LocationId", p.LocationId)
                            ' Booleans are sent as 1 or 0 to match the "@OnAirOnly = 0" style
                            ' tests in the query.
                            .AddWithValue("@OnAirOnly", If(p.OnAirOnly, 1, 0))
                            .AddWithValue("@IncludePreviews", If(p.IncludePreviews, 1, 0))
                            .AddWithValue("@UseItemType", If(p.UseItemType, 1, 0))
                            ' The item type is always sent, but the query ignores it while
                            ' @UseItemType is 0.
                            .AddWithValue("@ItemType", CInt(p.ItemType))
                        End With
                        Using reader As SqlDataReader = command.ExecuteReader()
                            While reader.Read()
                                ' The item as it is kept now (its copyright, artists and length for the
                                ' reports), with the title and content type it was played with.
                                Dim item As New MediaItem(reader.GetInt32(0))
                                ' Column 18 is ItemData. When it holds text, ReadItemData replaces
                                ' the bare item with the item as it is stored now. When it is null
                                ' or empty, the item keeps only its media id.
                                If Not reader.IsDBNull(18) AndAlso reader.GetString(18) > "" Then item = MyriadMedia.ReadItemData(reader.GetString(18))
                                ' The title and content type are overwritten with those logged at
                                ' play time. An item renamed since it played still shows the title
                                ' it played under.
                                item.ItemTitle = reader.GetString(1)
                                item.ContentType = CType(reader.GetInt32(2), MediaItem.ContentTypesEnum)
                                Dim log As New PlayLogItem With {
                                    .MediaId = reader.GetInt32(0),
                                    .MediaItem = item,
                                    .PlayerNumber = reader.GetInt32(3),
                                    .StartDateTimeUtc = Date.SpecifyKind(reader.GetDateTime(4), DateTimeKind.Utc),
                                    .PlayedDuration = TimeSpan.FromTicks(reader.GetInt64(5)),
                                    .PreviewMode = reader.GetBoolean(6),
                                    .StationId = reader.GetInt32(7),
                                    .PlayedLocationId = reader.GetInt32(8),
                                    .MyriadLoginName = reader.GetString(9),
                                    .HardwareState = reader.GetString(10),
                                    .OnAirMode = CType(reader.GetInt32(11), PlayLogItem.OnAirModeFlags),
                                    .Reference = reader.GetInt32(15),
                                    .PlayMode = CType(reader.GetInt32(16), PlayLogItem.PlayModeEnum),
                                    .ExtSchedulerReference = reader.GetString(17)}
                                ' The first artist comes from the stored item. It is empty when
                                ' the item has no artists, including when ItemData was missing.
                                result.Add(New PlayLogItemViewModel(log) With {
                                    .FirstArtistName = If(item.Artists.FirstOrDefault()?.ArtistName, ""),
                                    .StationName = If(reader.IsDBNull(12), "", reader.GetString(12)),
                                    .LocationName = If(reader.IsDBNull(13), "", reader.GetString(13)),
                                    .LocationNetworkName = If(reader.IsDBNull(14), "", reader.GetString(14))})
                            End While
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is SerializationException OrElse TypeOf ex Is Xml.XmlException
                    ' SerializationException and XmlException come from ReadItemData. One bad row
                    ' therefore throws away every row read so far.
                    ReportError("reading the play logs", ex, silent)
                    ExitMethod2(DbCoreShared.DebugMode, "failed")
                    ' Nothing marks a failure, which callers must tell apart from an empty list
                    ' (no matching logs).
                    Return Nothing
                End Try
                ' Logs the count on the success path, pairing with the EnterMethod2 call above.
                ExitMethod2(DbCoreShared.DebugMode, $"{result.Count} play logs")
                Return result
            End Function)
    End Function

End Class

''' <summary>
''' A location: a computer and profile that a program runs at ([Locations]).
''' </summary>
Public Class LocationInfo
    Public Property LocationId As Integer
    Public Property LocationName As String
End Class

Imports System.Globalization

''' <summary>
''' A log file: what ExportLog writes, and what a station imports as its main log
''' (MyriadLog.ImportLogAsync) and merges as its advert log (MyriadLog.MergeAdvertLogAsync).
''' UTF-8 text, one item a line, its fields separated by tabs:
''' <code>hour start (UTC)  item type  status  media id  title  reference time (UTC)</code>
''' for example "2024-03-01T09:00:00Z	Music	Ok	1001	Morning Song	2024-03-01T09:05:00Z". Times
''' are ISO 8601 with "Z", types and statuses are the names of MyriadItemTypes and
''' LogItemStatusEnum. Items keep their file order within their hour. Lines starting with "#"
''' are comments. A tab or line break in a title is written as a space.
''' </summary>
Public Class ScheduledLogFile

    Private Const TimeFormat As String = "yyyy-MM-dd'T'HH:mm:ss'Z'"

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _StationId As Integer
    Private ReadOnly _Progress As ProgressClass
    Private ReadOnly _Items As New LogItems

    Public Sub New(database As MyriadDatabase, stationId As Integer, progress As ProgressClass)
        _Database = database
        _StationId = stationId
        _Progress = progress
    End Sub

    Public Sub AddLogItem(item As LogItem)
        _Items.Add(item)
    End Sub

    ''' <summary>
    ''' Writes the items added, under a comment naming the station and the first hour.
    ''' </summary>
    Public Function SaveLogItemsToFile(fileName As String, startHourUtc As Date) As Boolean
        EnterMethod2(DbCoreShared.DebugMode, fileName)
        _Progress?.AddAction($"Writing {_Items.Count} items to '{IO.Path.GetFileName(fileName)}'")
        Dim station As StationInfo = Nothing
        _Database.Stations.TryGetValue(_StationId, station)
        Dim lines As New List(Of String) From {$"# Myriad log of station {If(station?.ToString(), _StationId.ToString())} from {startHourUtc.ToString(TimeFormat, CultureInfo.InvariantCulture)}"}
        For Each item As LogItem In _Items
            lines.Add(String.Join(vbTab, item.ItemSequence.HourStartDateTimeUtc.ToString(TimeFormat, CultureInfo.InvariantCulture), item.ItemType.ToString(), item.ItemStatus.ToString(),
                                  item.MediaId.ToInvariantString(), item.ItemTitle.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "),
                                  item.ReferenceDateTimeUtc.ToString(TimeFormat, CultureInfo.InvariantCulture)))
            If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = lines.Count * 100 / (_Items.Count + 1)
        Next
        Try
            IO.File.WriteAllLines(fileName, lines, Text.Encoding.UTF8)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            ReportError($"writing the log file '{fileName}'", ex)
            ExitMethod2(DbCoreShared.DebugMode, "failed")
            Return False
        End Try
        ExitMethod2(DbCoreShared.DebugMode, $"{_Items.Count} items")
        Return True
    End Function

    ''' <summary>
    ''' The items of a log file, each with the sequence of its hour and its place in that hour.
    ''' Throws FormatException at a line that is not an item.
    ''' </summary>
    Public Shared Function ReadLogItemsFromFile(fileName As String) As LogItems
        Dim result As New LogItems
        Dim indexes As New Dictionary(Of Date, Integer)
        For Each line As String In IO.File.ReadAllLines(fileName, Text.Encoding.UTF8)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim fields As String() = line.Split(ControlChars.Tab)
            If fields.Length <> 6 Then Throw New FormatException($"Not a log item: '{line}'")
            Dim hourUtc As Date = Date.ParseExact(fields(0), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
            Dim index As Integer = 0
            indexes.TryGetValue(hourUtc, index)
            indexes(hourUtc) = index + 1
            result.Add(New LogItem With {.ItemSequence = New LogItemSequence(hourUtc, index),
                                         .ItemType = CType([Enum].Parse(GetType(MyriadItemTypes), fields(1), True), MyriadItemTypes),
                                         .ItemStatus = CType([Enum].Parse(GetType(LogItemStatusEnum), fields(2), True), LogItemStatusEnum),
                                         .MediaId = Integer.Parse(fields(3), CultureInfo.InvariantCulture),
                                         .ItemTitle = fields(4),
                                         .ReferenceDateTimeUtc = Date.ParseExact(fields(5), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)})
        Next
        Return result
    End Function

End Class

Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' Which time of a log item the information window shows with its media item.
''' </summary>
Public Enum MediaItemInfoHistoryDateTypeEnum
    None = 0
    ''' <summary>
    ''' The log item's time (LogItem.ReferenceDateTimeUtc), local.
    ''' </summary>
    LogTime = 1
End Enum

''' <summary>
''' Shows a media item, as the database has it, of one station (one window a station).
''' </summary>
Partial Public Class MediaItemInformationWindow

    ''' <summary>
    ''' The item comes from the database and plays on the engine; the station's qae is not read.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, stationId As Integer, mediaEngine As MediaEngine, qae As Object)
        InitializeComponent()
        InfoViewControl.MyriadDatabase = database
        InfoViewControl.StationId = stationId
        InfoViewControl.MediaEngine = mediaEngine
    End Sub

    ''' <summary>
    ''' Shows the item as the database has it, or as given when it has none.
    ''' </summary>
    Public Async Function DisplayItemAsync(item As MediaItem) As Task
        Await InfoViewControl.DisplayItemAsync(item)
        LogTimeText.Visibility = Visibility.Collapsed
    End Function

    ''' <summary>
    ''' Shows the log item's media item (its title alone when the database has no such item), with
    ''' the log item's time when historyDateType is LogTime.
    ''' </summary>
    Public Async Function DisplayLogItemAsync(logItem As LogItem, historyDateType As MediaItemInfoHistoryDateTypeEnum) As Task
        Await InfoViewControl.DisplayItemAsync(New MediaItem(logItem.MediaId) With {.ItemTitle = logItem.ItemTitle})
        LogTimeText.Text = "In the log at: " & logItem.ReferenceDateTimeUtc.ToLocalTime().ToString("g")
        LogTimeText.Visibility = If(historyDateType = MediaItemInfoHistoryDateTypeEnum.LogTime, Visibility.Visible, Visibility.Collapsed)
    End Function

End Class

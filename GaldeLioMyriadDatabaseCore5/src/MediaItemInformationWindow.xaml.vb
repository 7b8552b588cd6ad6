Imports System.Windows
Imports System.Windows.Controls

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
''' The view of the media item the information window shows, of the station StationId.
''' </summary>
Public Class MediaItemInformationView
    Inherits ContentControl

    Public Property StationId As Integer
End Class

''' <summary>
''' Shows a media item, as the database has it, of one station (one window a station).
''' </summary>
Partial Public Class MediaItemInformationWindow

    Private ReadOnly _Database As MyriadDatabase

    ''' <summary>
    ''' The item's information comes from the database alone: the engine and the station's qae
    ''' are not read.
    ''' </summary>
    Public Sub New(database As MyriadDatabase, stationId As Integer, mediaEngine As MediaEngine, qae As Object)
        InitializeComponent()
        _Database = database
        InfoViewControl.StationId = stationId
    End Sub

    ''' <summary>
    ''' Shows the item as the database has it, or as given when it has none.
    ''' </summary>
    Public Async Function DisplayItemAsync(item As MediaItem) As Task
        Dim stored As MediaItem = Await Task.Run(Function() _Database.Media.ReadItem(item.MediaId))
        InfoViewControl.DataContext = New MediaItemViewModel(If(stored, item))
        LogTimeText.Visibility = Visibility.Collapsed
    End Function

    ''' <summary>
    ''' Shows the log item's media item (its title alone when the database has no such item), with
    ''' the log item's time when historyDateType is LogTime.
    ''' </summary>
    Public Async Function DisplayLogItemAsync(logItem As LogItem, historyDateType As MediaItemInfoHistoryDateTypeEnum) As Task
        Dim stored As MediaItem = Await Task.Run(Function() _Database.Media.ReadItem(logItem.MediaId))
        InfoViewControl.DataContext = New MediaItemViewModel(If(stored, New MediaItem(logItem.MediaId) With {.ItemTitle = logItem.ItemTitle}))
        LogTimeText.Text = logItem.ReferenceDateTimeUtc.ToLocalTime().ToString("g")
        LogTimeText.Visibility = If(historyDateType = MediaItemInfoHistoryDateTypeEnum.LogTime, Visibility.Visible, Visibility.Collapsed)
    End Function

End Class

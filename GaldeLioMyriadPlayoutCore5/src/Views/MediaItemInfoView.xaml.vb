Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' A media item of the station (the id typed, or the item given to DisplayItemAsync), played
''' and stopped on the tile's media engine.
''' </summary>
Partial Public Class MediaItemInfoView
    Implements IViewTileDatabase, IViewTileStation, IViewTileEngine

    Private _Item As MediaItem

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
    Public Property StationId As Integer Implements IViewTileStation.StationId
    Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    ''' <summary>
    ''' Plays the item, pauses it while playing, and plays it on again when paused.
    ''' </summary>
    Public ReadOnly Property PlayPauseCommand As New DelegateCommand(Sub() PlayItem(False))
    ''' <summary>
    ''' Plays the item, or stops (closes) it while playing.
    ''' </summary>
    Public ReadOnly Property PlayStopCommand As New DelegateCommand(Sub() PlayItem(True))

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

    Public Overrides Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        MyBase.SetXml(x, layoutBasePath)
        LockToStationId = ReadXmlValue(Settings, "lockToStationId", -1)
        Return True
    End Function

    ''' <summary>
    ''' Shows the item as the database has it, or as given when it has none.
    ''' </summary>
    Public Async Function DisplayItemAsync(item As MediaItem) As Task
        Dim stored As MediaItem = If(MyriadDatabase Is Nothing, Nothing, Await Task.Run(Function() MyriadDatabase.Media.ReadItem(item.MediaId)))
        _Item = If(stored, item)
        MediaIdBox.Text = _Item.MediaId.ToString()
        ItemPanel.DataContext = New MediaItemViewModel(_Item)
    End Function

    Private Async Sub ShowButton_Click(sender As Object, e As RoutedEventArgs) Handles ShowButton.Click
        Dim mediaId As Integer
        If Integer.TryParse(MediaIdBox.Text, mediaId) AndAlso MyriadDatabase IsNot Nothing AndAlso MyriadDatabase.Media.IsMediaIdValid(mediaId) Then Await DisplayItemAsync(New MediaItem(mediaId))
    End Sub

    Private Sub PlayItem(stopWhenPlaying As Boolean)
        If _Item Is Nothing OrElse MediaEngine Is Nothing Then Return
        Const user = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User
        Dim player = MediaEngine.MediaPlayers.GetPlayerByMediaId(_Item.MediaId)
        If player Is Nothing Then
            player = MediaEngine.MediaPlayers.GetAvailablePlayer(_Item.ContentType)
            player?.PlayItem(_Item, New MediaPlayerBase.ItemParams With {.ActionSource = user})
        ElseIf stopWhenPlaying AndAlso player.State.Status = MediaPlayerState.StatusEnum.Playing Then
            player.Close(user)
        Else
            player.PlayPause(user)
        End If
    End Sub

End Class

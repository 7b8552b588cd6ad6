Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The pad tile: the pad's list of items, its length and whether it plays; plays, stops and
''' empties it. With the log enabled its items can be dragged (as MediaItem) to the log.
''' </summary>
Public Class PadView
    Implements IViewTileEngine

    ''' <summary>
    ''' WithEvents, so clearing or replacing the player drops the subscription of ListChanged.
    ''' </summary>
    Private WithEvents _Player As MediaListPlayer
    ''' <summary>
    ''' The engine is used only to refresh the summary on any player action.
    ''' </summary>
    Private WithEvents _Engine As MediaEngine

    Public Sub New(player As MediaListPlayer)
        InitializeComponent()
        _Player = player
    End Sub

    ''' <summary>
    ''' Whether the pad's items may be dragged to the log.
    ''' </summary>
    Public Property IsLogEnabled As Boolean

    Private ReadOnly Property List As MediaList
        Get
            ' The pad list, when given, wins over the player's own list.
            Return If(PadMediaList, _Player?.MediaList)
        End Get
    End Property

    Private Sub ShowList()
        ' Rebinding to the list's Items shows the new list; with no list the view is blank.
        ItemsList.ItemsSource = List?.Items
        ShowSummary()
    End Sub

    Private Sub ShowSummary()
        Dim l = List
        ' E.g. "12 items, 45:30 (playing)"; the suffix appears only while the player's list is
        ' running.
        SummaryText.Text = If(l Is Nothing, "", $"{l.FullCount} items, {MediaPlayerTileItem.FormatTime(l.TotalLength)}{If(_Player IsNot Nothing AndAlso _Player.IsListRunning, " (playing)", "")}")
    End Sub

    Private Sub ListChanged(sender As MediaListPlayer, e As NotifyCollectionChangedEventArgs) Handles _Player.MediaListChangedEvent
        ' The list event may arrive off the UI thread, so the refresh is queued on the view's
        ' dispatcher.
        Dispatcher.BeginInvoke(New Action(AddressOf ShowSummary))
    End Sub

    Private Sub EngineAction(sender As MediaEngine, player As MediaPlayerBase, e As PlayerEventArgs) Handles _Engine.ActionEvent
        ' Any action of any engine player refreshes the summary, since the playing flag can change
        ' with it.
        Dispatcher.BeginInvoke(New Action(AddressOf ShowSummary))
    End Sub

    Private Sub Play_Click(sender As Object, e As RoutedEventArgs)
        _Player?.PlayList(PlayerEventArgs.ActionSourceEnum.User)
        ' Refreshed at once so the playing flag follows the click.
        ShowSummary()
    End Sub

    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        _Player?.StopList(MediaListPlayer.CloseItemLevelEnum.All, PlayerEventArgs.ActionSourceEnum.User)
        ShowSummary()
    End Sub

    Private Sub Remove_Click(sender As Object, e As RoutedEventArgs)
        ' ToList takes a copy, so removing items doesn't change SelectedItems while it is being
        ' walked.
        For Each item As MediaItem In ItemsList.SelectedItems.Cast(Of MediaItem).ToList()
            List?.Items.Remove(item)
        Next
    End Sub

    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs)
        List?.ClearItems()
    End Sub

    Private Sub ItemsList_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        ' Dragging starts only with the log enabled, the left button down and an item selected.
        If Not IsLogEnabled OrElse e.LeftButton <> MouseButtonState.Pressed OrElse ItemsList.SelectedItem Is Nothing Then Return
        ' The data is keyed by the MediaItem type, so a drop target can get it with
        ' GetData(GetType(MediaItem)).
        DragDrop.DoDragDrop(ItemsList, New DataObject(GetType(MediaItem), ItemsList.SelectedItem), DragDropEffects.Copy)
    End Sub

#Region "IViewTile"

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return _Engine
        End Get
        Set(value As MediaEngine)
            ' Only swaps the event subscription; the summary refreshes on the next event.
            _Engine = value
        End Set
    End Property

    Private _PadMediaList As MediaList
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList
        Get
            Return _PadMediaList
        End Get
        Set(value As MediaList)
            _PadMediaList = value
            ' Shows the new list at once.
            ShowList()
        End Set
    End Property

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Pad"
        End Get
    End Property

    Public Overrides Sub StartTile()
        ShowList()
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        ' In a single-line If, both statements after the colon run only when unloading; clearing
        ' the WithEvents fields removes their handlers.
        If unloading Then _Player = Nothing : _Engine = Nothing
    End Sub

#End Region

End Class

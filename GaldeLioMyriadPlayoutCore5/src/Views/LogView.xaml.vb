Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Prism.Commands

''' <summary>
''' The station's log, a page of it at a time around the highlit item (VisibleLogViewItems); its
''' commands act on the log, the highlight or the item given.
''' </summary>
Partial Public Class LogView
    Implements IViewTileEngine, IViewTileSegEdit

    Private _Log As MyriadLog
    ''' <summary>
    ''' The chain types set in the log while shown (the log's reads leave them out).
    ''' </summary>
    Private ReadOnly _ChainTypes As New Dictionary(Of Long, LogItemChainTypeEnum)
    Private _Showing As Boolean

    Public Sub New()
        InitializeComponent()
        ' The loader reads _Log each time it runs, so later page reads use whichever log
        ' OnSourceChanged last set without rebuilding VisibleLogViewItems; with no log it returns
        ' a completed task holding Nothing instead of reading.
        VisibleLogViewItems = New VisibleLogViewItems(Function(first, last) If(_Log Is Nothing, Task.FromResult(Of LogItems)(Nothing), _Log.ReadDisplayItemsForHoursAsync(first, last, True, True)))
        ' Every change of the page or of the highlight rebuilds the list's rows through ShowItems.
        AddHandler VisibleLogViewItems.Changed, Sub() ShowItems()
        JumpToNowCommand = New DelegateCommand(Of PlayoutCoreShared.DelegateCommandCallerTypeEnum)(Sub(caller) JumpToNowAsync())
        ' Directions are signed steps: +1 moves to the next hour start or down a page or item, -1
        ' moves to the previous hour or up.
        JumpToNextHourStartCommand = New DelegateCommand(Sub() VisibleLogViewItems.JumpToHourStartAsync(1))
        JumpToPreviousHourStartCommand = New DelegateCommand(Sub() VisibleLogViewItems.JumpToHourStartAsync(-1))
        ScrollPageUpCommand = New DelegateCommand(Sub() VisibleLogViewItems.ScrollPageAsync(-1))
        ScrollPageDownCommand = New DelegateCommand(Sub() VisibleLogViewItems.ScrollPageAsync(1))
        ScrollItemUpCommand = New DelegateCommand(Sub() VisibleLogViewItems.ScrollItemAsync(-1))
        ScrollItemDownCommand = New DelegateCommand(Sub() VisibleLogViewItems.ScrollItemAsync(1))
        PreviewItemCommand = New DelegateCommand(Of QuickPlayMediaModeEnum)(AddressOf PreviewItem)
        ' Both item edits go through EditItemAsync, which hands the edit the item's hour's items
        ' and its index there; deleting removes that entry.
        DeleteItemCommand = New DelegateCommand(Of LogItem)(Sub(item) EditItemAsync(item, Sub(items, i) items.RemoveAt(i), "delete"))
        ' Xor flips only the SoftDeleted flag, so an item that has it loses it, one without it
        ' gains it, and the status's other flags stay as they were.
        SoftDeleteRestoreItemCommand = New DelegateCommand(Of LogItem)(Sub(item) EditItemAsync(item, Sub(items, i) items(i).ItemStatus = items(i).ItemStatus Xor LogItemStatusEnum.SoftDeleted, "soft delete or restore"))
        ToggleItemChainTypeCommand = New DelegateCommand(Of LogItem)(AddressOf ToggleItemChainType)
        SegEditCommand = New DelegateCommand(Of LogItem)(AddressOf SegEdit)
    End Sub

    ''' <summary>
    ''' Raised only by SegEdit, carrying the item, its related items from VisibleLogViewItems, the
    ''' station and the database.
    ''' </summary>
    Public Event SegEditItem(sender As IViewTileSegEdit, e As IViewTileSegEdit.SegEditLogItemEventArgs) Implements IViewTileSegEdit.SegEditItem

    Public ReadOnly Property VisibleLogViewItems As VisibleLogViewItems
    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Log"
        End Get
    End Property

    ''' <summary>
    ''' Highlights the QAE's current item, else the item of the time now.
    ''' </summary>
    Public ReadOnly Property JumpToNowCommand As DelegateCommand(Of PlayoutCoreShared.DelegateCommandCallerTypeEnum)
    Public ReadOnly Property JumpToNextHourStartCommand As DelegateCommand
    Public ReadOnly Property JumpToPreviousHourStartCommand As DelegateCommand
    Public ReadOnly Property ScrollPageUpCommand As DelegateCommand
    Public ReadOnly Property ScrollPageDownCommand As DelegateCommand
    Public ReadOnly Property ScrollItemUpCommand As DelegateCommand
    Public ReadOnly Property ScrollItemDownCommand As DelegateCommand
    ''' <summary>
    ''' Plays the highlit item's media on the tile's engine.
    ''' </summary>
    Public ReadOnly Property PreviewItemCommand As DelegateCommand(Of QuickPlayMediaModeEnum)
    Public ReadOnly Property DeleteItemCommand As DelegateCommand(Of LogItem)
    ''' <summary>
    ''' Takes the item out of play (LogItemStatusEnum.SoftDeleted), or puts it back.
    ''' </summary>
    Public ReadOnly Property SoftDeleteRestoreItemCommand As DelegateCommand(Of LogItem)
    Public ReadOnly Property ToggleItemChainTypeCommand As DelegateCommand(Of LogItem)
    ''' <summary>
    ''' Asks for the segue from the item into the next to be edited (SegEditItem).
    ''' </summary>
    Public ReadOnly Property SegEditCommand As DelegateCommand(Of LogItem)

    Public Function JumpToAsync(sequence As LogItemSequence, rowsAbove As Integer) As Task(Of Boolean)
        Return VisibleLogViewItems.JumpToAsync(sequence, rowsAbove)
    End Function

    Public Function JumpToAsync(time As Date) As Task(Of Boolean)
        Return VisibleLogViewItems.JumpToAsync(time)
    End Function

    ''' <summary>
    ''' Puts the QAE's current item on the page with 2 rows above it; with no QAE or no current
    ''' item, jumps to the time now, in UTC, also passing 2.
    ''' </summary>
    Public Function JumpToNowAsync() As Task(Of Boolean)
        Dim current As LogItem = Qae?.CurrentItem?.LogItem
        If current IsNot Nothing Then Return JumpToAsync(current.ItemSequence, 2)
        Return VisibleLogViewItems.JumpToAsync(Date.UtcNow, 2)
    End Function

    ''' <summary>
    ''' Runs on each change of MyriadDatabase or StationId and on StartTile. Returning when the log
    ''' is unchanged keeps a repeated set from re-hooking the event or jumping the page. Otherwise
    ''' the old log is unhooked before the swap, so it stops writing into _ChainTypes, and the
    ''' recorded chain types are cleared because they belonged to it.
    ''' </summary>
    Protected Overrides Sub OnSourceChanged()
        Dim log As MyriadLog = If(StationId < 0, Nothing, TryCast(MyriadDatabase?.GetSharedPlayoutLog(StationId, True), MyriadLog))
        If log Is _Log Then Return
        If _Log IsNot Nothing Then RemoveHandler _Log.ItemChangedEvent, AddressOf Log_ItemChanged
        _Log = log
        _ChainTypes.Clear()
        If log Is Nothing Then Return
        AddHandler log.ItemChangedEvent, AddressOf Log_ItemChanged
        JumpToNowAsync()
    End Sub

    ''' <summary>
    ''' Records only chain-type changes, keyed by item reference, under the same lock that
    ''' ToggleItemChainType reads through.
    ''' </summary>
    Private Sub Log_ItemChanged(sender As ILog, reference As Long, changeType As ILog.ItemChangeTypeEnum, newValue As Object)
        If changeType = ILog.ItemChangeTypeEnum.ChainType Then SyncLock _ChainTypes : _ChainTypes(reference) = CType(newValue, LogItemChainTypeEnum) : End SyncLock
    End Sub

    Private Sub PreviewItem(mode As QuickPlayMediaModeEnum)
        Dim item As LogItem = VisibleLogViewItems.HighlitItem
        ' Needs a highlit item with a positive media id and a database; the media item is read
        ' afresh from the database, not taken from the log item.
        If item Is Nothing OrElse item.MediaId <= 0 OrElse MyriadDatabase Is Nothing Then Return
        PlayoutCoreShared.QuickPlayMediaItem(MyriadDatabase.Media.ReadItem(item.MediaId), mode, owner:=MediaEngine, myriadDatabase:=MyriadDatabase)
    End Sub

    Private Async Sub EditItemAsync(item As LogItem, edit As Action(Of LogItems, Integer), reason As String)
        ' The page is refreshed only when the hour's edit reports success.
        If Await VisibleLogViewItems.EditItemHourAsync(_Log, item, edit, reason) Then Await VisibleLogViewItems.RefreshAsync()
    End Sub

    ''' <summary>
    ''' Through the QAE when it holds the item (it knows its chain type), else in the log.
    ''' </summary>
    Private Sub ToggleItemChainType(item As LogItem)
        If item Is Nothing Then Return
        ' The QAE's item is matched to the log item by Reference.
        Dim qaeItem As QaeBaseItem = Qae?.ActiveItems.GetAllItems().FirstOrDefault(Function(q) q.LogItem?.Reference = item.Reference)
        If qaeItem IsNot Nothing Then
            Qae.ToggleItemChainTypeAsync(qaeItem)
        ElseIf _Log IsNot Nothing Then
            Dim chainType As LogItemChainTypeEnum
            ' An item with no recorded change reads as None, the default TryGetValue leaves, so
            ' its first toggle sets ChainToOutroSelect, and once the log's event records that, the
            ' next toggle sets None.
            SyncLock _ChainTypes : _ChainTypes.TryGetValue(item.Reference, chainType) : End SyncLock
            _Log.SetItemChainTypeAsync(item.ItemSequence, If(chainType = LogItemChainTypeEnum.None, LogItemChainTypeEnum.ChainToOutroSelect, LogItemChainTypeEnum.None), True)
        End If
    End Sub

    Private Sub SegEdit(item As LogItem)
        If item Is Nothing Then Return
        RaiseEvent SegEditItem(Me, New IViewTileSegEdit.SegEditLogItemEventArgs With {.Item = item, .RelatedItems = VisibleLogViewItems.GetRelatedItems(item), .StationId = StationId, .Database = MyriadDatabase})
    End Sub

    Private Sub ShowItems()
        _Showing = True
        ' Times are shown local, and soft-deleted items get a strikethrough.
        Dim rows = VisibleLogViewItems.ShownItems.Select(Function(i) New With {.Time = i.ReferenceDateTimeUtc.ToLocalTime(), .Item = i,
                                                                               .Decorations = If(i.ItemStatus.HasFlag(LogItemStatusEnum.SoftDeleted), TextDecorations.Strikethrough, Nothing)}).ToList()
        ItemsList.ItemsSource = rows
        ' The highlit item is matched by reference, so the highlight follows the same object the
        ' page holds.
        ItemsList.SelectedItem = rows.FirstOrDefault(Function(r) r.Item Is VisibleLogViewItems.HighlitItem)
        _Showing = False
    End Sub

    Private Sub ItemsList_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ItemsList.SelectionChanged
        ' Ignores the selection changes ShowItems causes, and a cleared selection (index -1).
        If _Showing OrElse ItemsList.SelectedIndex < 0 Then Return
        ' Rows are built from ShownItems in the same order, so the list's index is the item's
        ' index there.
        Dim item As LogItem = VisibleLogViewItems.ShownItems(ItemsList.SelectedIndex)
        ' Passing the row's index as rowsAbove keeps the clicked item on the same row; clicking
        ' row 3 jumps with 3 rows above it, so the page doesn't move under the pointer.
        VisibleLogViewItems.JumpToAsync(item.ItemSequence, ItemsList.SelectedIndex)
    End Sub

    Private Sub ItemsList_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ItemsList.PreviewKeyDown
        ' Only Up, Down, PageUp and PageDown map to commands; any other key reaches the list
        ' untouched.
        Dim command As DelegateCommand = If(e.Key = Key.Up, ScrollItemUpCommand, If(e.Key = Key.Down, ScrollItemDownCommand,
                                         If(e.Key = Key.PageUp, ScrollPageUpCommand, If(e.Key = Key.PageDown, ScrollPageDownCommand, Nothing))))
        If command Is Nothing Then Return
        command.Execute()
        ' Marking the key handled stops the list moving its own selection as well.
        e.Handled = True
    End Sub

    Private Sub ItemsList_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ItemsList.PreviewMouseWheel
        ' One item per wheel event whatever its delta: a positive delta scrolls up one item, any
        ' other scrolls down one.
        VisibleLogViewItems.ScrollItemAsync(If(e.Delta > 0, -1, 1))
        e.Handled = True
    End Sub

End Class

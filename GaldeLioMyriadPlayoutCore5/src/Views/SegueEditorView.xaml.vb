Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The segue editor: auditions the segue from a log item into the next one (SegueEditor). Until
''' it is given one (DisplaySegue), it shows the QAE's, from its first active item into the next.
''' </summary>
Partial Public Class SegueEditorView
    Implements IViewTileEngine

    Public Sub New()
        InitializeComponent()
        ' All the view's bindings go to the editor.
        DataContext = SegueEditor
    End Sub

    Public ReadOnly Property SegueEditor As New SegueEditor

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Segue Editor"
        End Get
    End Property

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return SegueEditor.MediaEngine
        End Get
        Set(value As MediaEngine)
            SegueEditor.MediaEngine = value
        End Set
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    ''' <summary>
    ''' Once a segue is given by DisplaySegue, QAE changes no longer replace it for the life of the
    ''' view.
    ''' </summary>
    Private _SegueGiven As Boolean

    Public Sub DisplaySegue(item As LogItem, relatedItems As LogItems)
        _SegueGiven = True
        SegueEditor.SetSegue(item, relatedItems)
    End Sub

    Protected Overrides Sub OnQaeChanged(oldQae As QnxtAudioEngine, newQae As QnxtAudioEngine)
        ' The list handler moves from the old QAE to the new one, so only the current QAE drives
        ' the segue.
        If oldQae IsNot Nothing Then RemoveHandler oldQae.ActiveItems.ListChanged, AddressOf ActiveItems_ListChanged
        If newQae IsNot Nothing Then AddHandler newQae.ActiveItems.ListChanged, AddressOf ActiveItems_ListChanged
        OnTileThread(AddressOf ShowQaeSegue)
    End Sub

    Private Sub ActiveItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs)
        OnTileThread(AddressOf ShowQaeSegue)
    End Sub

    Private Sub ShowQaeSegue()
        ' Nothing changes while auditioning, since SetSegue would stop the playback.
        If _SegueGiven OrElse SegueEditor.IsPlaying OrElse Qae Is Nothing Then Return
        ' The first two active items that have log items, in the QAE's order.
        Dim items As List(Of LogItem) = Qae.ActiveItems.GetAllItems().Select(Function(i) i.LogItem).Where(Function(i) i IsNot Nothing).Take(2).ToList()
        ' The same outgoing item keeps the current segue; with no items and no segue shown this
        ' also returns.
        If items.FirstOrDefault() Is SegueEditor.OutItem Then Return
        Dim related As New LogItems
        ' The second item is the only related item, so SetSegue picks it when its sequence is
        ' after the first's.
        related.AddRange(items.Skip(1))
        SegueEditor.SetSegue(items.FirstOrDefault(), related)
    End Sub

    Protected Overrides Sub OnSourceChanged()
        ' The editor reads its media and the station's log through these, so they follow the
        ' tile's source.
        SegueEditor.Database = MyriadDatabase
        SegueEditor.StationId = StationId
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        ' Playback stops before the base class stops the tile, so the auditioning players are
        ' closed.
        SegueEditor.StopPlayback()
        MyBase.StopTile(unloading)
    End Sub

End Class

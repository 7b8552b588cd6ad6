Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The segue editor: auditions the segue from a log item into the next one (SegueEditor).
''' </summary>
Partial Public Class SegueEditorView
    Implements IViewTileEngine

    Public Sub New()
        InitializeComponent()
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

    Public Sub DisplaySegue(item As LogItem, relatedItems As LogItems)
        SegueEditor.SetSegue(item, relatedItems)
    End Sub

    Protected Overrides Sub OnSourceChanged()
        SegueEditor.Database = MyriadDatabase
        SegueEditor.StationId = StationId
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        SegueEditor.StopPlayback()
        MyBase.StopTile(unloading)
    End Sub

End Class

Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' The media engine's players in short: each one's number, time left and progress.
''' </summary>
Public Class MiniMediaPlayersView
    Implements IViewTileEngine

    Public ReadOnly Property Model As New MediaPlayersTileModel

    Public Sub New()
        InitializeComponent()
        _MetricsWatcher = New ViewWatcher(Me)
        DataContext = Model
    End Sub

#Region "IViewTile"

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return Model.Engine
        End Get
        Set(value As MediaEngine)
            Model.Engine = value
        End Set
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public ReadOnly Property TileTitle As String = "Mini Media Players" Implements IViewTile.TileTitle
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile
        Model.Refresh()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        Model.Refresh()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        Model.Clear()
    End Sub

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IXMLStorable.SetXml
        Return True
    End Function

    Public Function GetXml() As XElement Implements IXMLStorable.GetXml
        Return New XElement("miniMediaPlayersSettings")
    End Function

#End Region

End Class

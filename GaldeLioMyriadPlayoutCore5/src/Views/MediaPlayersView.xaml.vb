Imports System.Windows
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports ActionSourceEnum = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum

''' <summary>
''' The tile of the media engine's players: each one's item, state and times, with play/pause and stop.
''' </summary>
Public Class MediaPlayersView
    Implements IViewTileEngine

    Public ReadOnly Property Model As New MediaPlayersTileModel

    Public Sub New()
        InitializeComponent()
        _MetricsWatcher = New ViewWatcher(Me)
        DataContext = Model
    End Sub

    Private Sub PlayPause_Click(sender As Object, e As RoutedEventArgs)
        CType(CType(sender, FrameworkElement).DataContext, MediaPlayerTileItem).Player.PlayPause(ActionSourceEnum.User)
    End Sub

    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        CType(CType(sender, FrameworkElement).DataContext, MediaPlayerTileItem).Player.Close(ActionSourceEnum.User)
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
    Public ReadOnly Property TileTitle As String = "Media Players" Implements IViewTile.TileTitle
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
        Return New XElement("mediaPlayersSettings")
    End Function

#End Region

End Class

Imports System.Windows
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
    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Media Players"
        End Get
    End Property

    Public Overrides Sub StartTile()
        Model.Refresh()
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        Model.Clear()
    End Sub

#End Region

End Class

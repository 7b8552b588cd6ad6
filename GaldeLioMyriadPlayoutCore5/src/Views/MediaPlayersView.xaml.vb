Imports System.Windows
Imports ActionSourceEnum = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum

''' <summary>
''' The tile of the media engine's players: each one's item, state and times, with play/pause and stop.
''' </summary>
Public Class MediaPlayersView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PlayPause_Click(sender As Object, e As RoutedEventArgs)
        CType(CType(sender, FrameworkElement).DataContext, MediaPlayerTileItem).Player.PlayPause(ActionSourceEnum.User)
    End Sub

    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        CType(CType(sender, FrameworkElement).DataContext, MediaPlayerTileItem).Player.Close(ActionSourceEnum.User)
    End Sub

    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Media Players"
        End Get
    End Property

End Class

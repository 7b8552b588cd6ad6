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
    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Mini Media Players"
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

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A tile of the media engine's players (the full and the mini one): its model shows the players
''' of the tile's engine.
''' </summary>
Public Class PlayersTileBase
    Inherits TileControlBase
    Implements IViewTileEngine

    Public ReadOnly Property Model As New MediaPlayersTileModel

    Public Sub New()
        DataContext = Model
    End Sub

    Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Get
            Return Model.Engine
        End Get
        Set(value As MediaEngine)
            Model.Engine = value
        End Set
    End Property

    Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

    Public Overrides Sub StartTile()
        Model.Refresh()
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        Model.Clear()
    End Sub

End Class

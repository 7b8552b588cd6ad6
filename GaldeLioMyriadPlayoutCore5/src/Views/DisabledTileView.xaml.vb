''' <summary>
''' Stands in a layout for a tile whose feature is not licensed or whose type is unknown; keeps
''' the tile's settings so the layout saves them back.
''' </summary>
Partial Public Class DisabledTileView
End Class

Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' The media wall: a page of ids' items as a grid.
''' </summary>
Partial Public Class MediaGridView

    ''' <summary>
    ''' Asks for Item (a MediaItemViewModel) to be edited or recorded into; EditType: the kind of
    ''' edit.
    ''' </summary>
    Public Class EditMediaItemEventArgs
        Inherits IViewTileEditable.RecordItemEventArgs
        Public ReadOnly Property Item As Object
        Public ReadOnly Property EditType As EditMediaTypeEnum
        Public Sub New(item As Object, editType As EditMediaTypeEnum)
            _Item = item
            _EditType = editType
        End Sub
    End Class

    Public Overrides Sub StartTile()
        MyBase.StartTile()
        ShowPage(StartMediaId)
    End Sub

End Class

Imports GaldeLio.MyriadDatabaseCore5
Imports Prism.Commands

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

    ''' <summary>
    ''' Selects the item after the selected one; after the page's last, the next page's first (the
    ''' first page's after the highest id).
    ''' </summary>
    Public ReadOnly Property ScrollItemDownCommand As New DelegateCommand(AddressOf ScrollItemDown)

    Private Sub ScrollItemDown()
        Dim items = ViewModel.FilteredDisplayItems
        Dim index = items.IndexOf(SelectedItem) + 1
        If index >= items.Count Then
            ShowPage(If(StartMediaId + PageSize > If(MyriadDatabase?.MaxMediaId, 0), 1, StartMediaId + PageSize))
            index = 0
        End If
        If index < items.Count Then SelectedItem = items(index)
    End Sub

End Class

Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' The segue editor in a window of its own, for one station.
''' </summary>
Partial Public Class SegueEditorWindow

    Public Sub DisplaySegue(item As LogItem, relatedItems As LogItems)
        SegEditView.DisplaySegue(item, relatedItems)
    End Sub

    Private Sub SegueEditorWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        SegEditView.StopTile(True)
    End Sub

End Class

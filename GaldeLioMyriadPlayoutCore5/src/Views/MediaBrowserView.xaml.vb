''' <summary>
''' Browses the library a page of ids at a time, as a list.
''' </summary>
Partial Public Class MediaBrowserView

    Public Overrides Sub StartTile()
        MyBase.StartTile()
        ShowPage(StartMediaId)
    End Sub

End Class

''' <summary>
''' An image of a media item (a cover or a picture of the artist): a file in the media folder
''' (MyriadMedia.ReadItemImages).
''' </summary>
Public Class MediaImage

    Public Property Location As String = ""

End Class

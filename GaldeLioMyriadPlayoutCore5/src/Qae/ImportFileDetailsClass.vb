''' <summary>
''' A file to import into the media library: the id it goes to (0: one is found), the import's
''' parameters (MyriadMedia.ImportMediaFileParams or ImportTransportFileParams, with their
''' progress) and whether it was imported.
''' </summary>
Public Class ImportFileDetailsClass
    Public Property MediaId As Integer
    Public Property Filename As String = ""
    Public Property Params As Object
    Public Property Success As Boolean
End Class

''' <summary>
''' A section of an upload: the track (or chapter) that starts at StartTime.
''' </summary>
Public Class MixcloudUploadSection

    Public Property ArtistName As String = ""
    Public Property TrackTitle As String = ""
    Public Property ChapterName As String = ""
    Public Property StartTime As TimeSpan

End Class

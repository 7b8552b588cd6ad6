''' <summary>
''' An artist of a media item: the artist's id (0 for one not in the artists list) and name.
''' </summary>
<DataContract>
Public Class ArtistInfo

    Public Sub New()
    End Sub

    Public Sub New(artistId As Integer, artistName As String)
        Me.ArtistId = artistId
        Me.ArtistName = artistName
    End Sub

    <DataMember> Public Property ArtistId As Integer

    <DataMember> Public Property ArtistName As String = ""

    Public Overrides Function ToString() As String
        Return ArtistName
    End Function

End Class

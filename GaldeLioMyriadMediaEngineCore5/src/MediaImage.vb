''' <summary>
''' An image of a media item (a cover or a picture of the artist): a file in the media folder
''' (the database's MyriadMedia.ReadItemImages). Kept with the item (MediaItem.ImageLocations).
''' </summary>
<DataContract>
Public Class MediaImage

    ''' <summary>
    ''' The files an image is kept as: Original, the image file as it was imported.
    ''' </summary>
    Public Enum ImageTypeEnum
        Original = 0
    End Enum

    <DataMember> Public Property Location As String = ""

    ''' <summary>
    ''' The image's file of the type.
    ''' </summary>
    Public Function GetLocation(imageType As ImageTypeEnum) As String
        Return Location
    End Function

End Class

''' <summary>
''' What a media item is (MediaItem.ItemType, and the item type of the media ranges): a song, a
''' link (speech between songs), a time announcement.
''' </summary>
Public Enum MediaItemTypes
    Song = 0
    Link = 1
    TimeAnnouncement = 2
End Enum

''' <summary>
''' An item type (MediaItemTypes, as MediaItem.ItemType holds it) and the words for it.
''' </summary>
Public Class MediaItemTypeInfo

    Public Sub New(itemType As Integer)
        Me.ItemType = itemType
    End Sub

    Public ReadOnly Property ItemType As Integer

    ''' <summary>
    ''' The name of the item type; Nothing for a number MediaItemTypes has no name for.
    ''' </summary>
    Public ReadOnly Property ItemTypeDescription As String
        Get
            Return [Enum].GetName(GetType(MediaItemTypes), ItemType)
        End Get
    End Property

End Class

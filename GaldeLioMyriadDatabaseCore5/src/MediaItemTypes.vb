''' <summary>
''' What a media item is (MediaItem.ItemType, and the item type of the media ranges): a song, a
''' link (speech between songs), a time announcement.
''' </summary>
Public Enum MediaItemTypes
    Song = 0
    Link = 1
    TimeAnnouncement = 2
End Enum

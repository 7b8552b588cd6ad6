''' <summary>
''' The kind of media whose images are looked up (MyriadMedia.GetMediaItemImageFilename):
''' AudioTrack, a media item's audio.
''' </summary>
Public Enum MediaType
    AudioTrack = 0
End Enum

''' <summary>
''' The application areas of the Myriad programs, which they register with the directory at
''' start, and the events of each.
''' </summary>
Public NotInheritable Class SecurityLogging

    ''' <summary>
    ''' The areas, which are the types of their events in the log (EventItem.EventType).
    ''' </summary>
    Public Enum ApplicationAreaEnum
        <Description("Myriad Playout")> MyriadPlayout = 2001
        <Description("Media Wall")> MediaWall = 2002
        <Description("Audio Engine")> AudioEngine = 2004
    End Enum

    ''' <summary>
    ''' The events of the Media Wall area (what is done to media items).
    ''' </summary>
    Public Enum MediaWallEventIdsEnum
        <Description("New audio created")> CreateNewAudio = 1
        <Description("Media item updated")> UpdateMediaItem = 2
        <Description("No write permission to the media item")> NoWritePermissionsToMediaItem = 3
        <Description("New recorder item saved")> NewRecorderItemSaved = 4
        <Description("Published to Mixcloud")> PublishToMixcloud = 61
    End Enum

    ''' <summary>
    ''' An area, and the enum of its events (Nothing when they have no descriptions).
    ''' </summary>
    Public Class ApplicationAreaInfo
        Public Property AppAreaId As ApplicationAreaEnum
        Public Property EventsEnum As Type
    End Class

    Public Shared Function GetAllApplicationAreas() As List(Of ApplicationAreaInfo)
        Return New List(Of ApplicationAreaInfo) From {
            New ApplicationAreaInfo With {.AppAreaId = ApplicationAreaEnum.MyriadPlayout, .EventsEnum = GetType(EventItem.ConfigSaveTypeEnum)},
            New ApplicationAreaInfo With {.AppAreaId = ApplicationAreaEnum.MediaWall, .EventsEnum = GetType(MediaWallEventIdsEnum)},
            New ApplicationAreaInfo With {.AppAreaId = ApplicationAreaEnum.AudioEngine}}
    End Function

End Class

''' <summary>
''' What a log item is. Song and Link name it by its media's type (MediaItemTypes), as the
''' now-playing commands' JSON does.
''' </summary>
Public Enum MyriadItemTypes
    Music = 0
    Advert = 1
    SegueIn = 2
    SegueOut = 3
    TimeMarker = 4
    Variamax = 5
    Song = 6
    Link = 7
End Enum

''' <summary>
''' NoMedia: a slot without media yet, such as an advert break before the adverts are merged;
''' isPlaying: a player is playing the item; SoftDeleted: taken out of play, but kept to restore.
''' </summary>
<Flags>
Public Enum LogItemStatusEnum
    Ok = 0
    NoMedia = 1
    isPlaying = 2
    SoftDeleted = 4
End Enum

''' <summary>
''' Where a player is with the item.
''' </summary>
Public Enum LogItemPlayingStateEnum
    Empty = 0
End Enum

''' <summary>
''' VariamaxHasBeenRun: the hour's Variamax item has already fitted the hour.
''' </summary>
<Flags>
Public Enum LogItemFlagsEnum
    None = 0
    VariamaxHasBeenRun = 1
End Enum

''' <summary>
''' How the item leads into the next one when it ends (MyriadLog.SetItemChainTypeAsync).
''' </summary>
Public Enum LogItemChainTypeEnum
    None = 0
    ChainToOutroSelect = 1
End Enum

''' <summary>
''' An item of a station's log (a row of [LogItems]).
''' </summary>
Public Class LogItem

    ''' <summary>
    ''' Which information ReadItems reads beyond the item's own columns. The items here have
    ''' none beyond them, so each value reads the same.
    ''' </summary>
    <Flags>
    Public Enum AdditionalInfoEnum
        AdditionalInfoMask = 1
        All = AdditionalInfoMask
    End Enum

    ''' <summary>
    ''' How the player trims the item to fit (by AutoTrim).
    ''' </summary>
    Public Enum AutoTrimModeEnum
        None = 0
    End Enum

    Public Property ItemSequence As LogItemSequence

    ''' <summary>
    ''' The item's reference in the station's log: its sequence's value, unique in the log.
    ''' </summary>
    Public ReadOnly Property Reference As Long
        Get
            Return ItemSequence.Reference
        End Get
    End Property

    Public Property ItemType As MyriadItemTypes
    Public Property ItemStatus As LogItemStatusEnum
    Public Property MediaId As Integer
    Public Property ItemTitle As String = ""
    ''' <summary>
    ''' The item's time in its hour; adverts with the same time form one break.
    ''' </summary>
    Public Property ReferenceDateTimeUtc As Date

#Region "playout"

    ' What the playout program tracks of the item while it plays the log; [LogItems] does not
    ' keep these (ReadItems leaves them at their defaults, WriteHour drops them).

    ''' <summary>
    ''' When the item was played, and for how long, at which location.
    ''' </summary>
    Public Property PlayedDateTime As Date
    Public Property PlayedLength As TimeSpan
    Public Property PlayedLocation As Integer
    Public Property PlayingState As LogItemPlayingStateEnum
    ''' <summary>
    ''' The location whose player has the item.
    ''' </summary>
    Public Property PlayingLocation As Integer
    Public Property AutoTrimMode As AutoTrimModeEnum
    Public Property AutoTrim As TimeSpan
    Public Property CreatedDateTime As Date
    Public Property LastEditLocationId As Integer
    Public Property LastMajorEditAction As String = ""
    Public Property ItemTitleId As Integer
    ''' <summary>
    ''' The item's artists, first to last.
    ''' </summary>
    Public Property Artists As New List(Of ArtistInfo)
    ''' <summary>
    ''' The item's information fields, 1 to 6 (0 is not used).
    ''' </summary>
    Public Property Information As Integer() = New Integer(6) {}
    Public Property InformationString As String() = {"", "", "", "", "", "", ""}
    ''' <summary>
    ''' Where the item starts and its extro, in its audio.
    ''' </summary>
    Public Property StartOffset As TimeSpan
    Public Property ExtroOffset As TimeSpan
    ''' <summary>
    ''' The changes of volume the item plays with.
    ''' </summary>
    Public Property VolumePoints As New List(Of MediaVolumePoint)
    ''' <summary>
    ''' The length the item plays for.
    ''' </summary>
    Public Property ActualLength As TimeSpan
    Public Property ItemFlags As LogItemFlagsEnum
    ''' <summary>
    ''' The media item the log item was made from, or holds for its timings; Nothing when none.
    ''' </summary>
    Public Property MediaItem As MediaItem

#End Region

End Class

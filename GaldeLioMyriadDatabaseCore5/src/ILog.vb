''' <summary>
''' A station's log, as MyriadDatabase.GetSharedPlayoutLog gives it (a <see cref="MyriadLog"/>).
''' </summary>
Public Interface ILog

    ''' <summary>
    ''' An hour of the log ([LogHours]).
    ''' </summary>
    Class HourStartItem
        Public Property HourStartDateTimeUtc As Date
        ''' <summary>
        ''' The advert log has been merged into the hour's breaks.
        ''' </summary>
        Public Property AdvertsMerged As Boolean
    End Class

    ''' <summary>
    ''' What changed of a log item (ItemChangedEvent).
    ''' </summary>
    Enum ItemChangeTypeEnum
        ChainType
    End Enum

    ''' <summary>
    ''' An item of the log changed: the item with that reference (LogItem.Reference), what changed
    ''' of it, and its new value.
    ''' </summary>
    Event ItemChangedEvent(sender As ILog, reference As Long, changeType As ItemChangeTypeEnum, newValue As Object)

    ReadOnly Property StationSettings As StationSettings

    ''' <summary>
    ''' What the station's audio engine is doing, shared with the log while the engine runs it;
    ''' Nothing while none does.
    ''' </summary>
    Property QaeState As QaeStateInfo

    ''' <summary>
    ''' The hour (LogItemSequence.SequenceBase) when it is in the log; Nothing when it is not, or
    ''' can't be read.
    ''' </summary>
    Function ReadHourStartItem(sequenceBase As Integer, silent As Boolean) As HourStartItem

    ''' <summary>
    ''' The hour that hourUtc falls in, when it is in the log; Nothing when it is not, or can't be
    ''' read.
    ''' </summary>
    Function ReadHourStartItem(hourUtc As Date, silent As Boolean) As HourStartItem

    ''' <summary>
    ''' The first item of the log, in log order, whose reference time is at or after timeUtc;
    ''' an empty sequence (Reference 0) when there is none.
    ''' </summary>
    Function ReadFirstItemSequenceAfterTime(timeUtc As Date) As LogItemSequence

    ''' <summary>
    ''' The place of the log item with that reference (LogItem.Reference); an empty sequence
    ''' (SequenceBase 0) when the log has no such item.
    ''' </summary>
    Function ReadItemSequence(reference As Long) As LogItemSequence

    ''' <summary>
    ''' A new log item (not yet in the log) that plays the media item; Nothing without one.
    ''' </summary>
    Function GetNewLogItemFromMediaItem(mediaItem As MyriadMediaEngineCore5.MediaItem) As LogItem

    ''' <summary>
    ''' Puts the hour that hourUtc starts in the log with these items, in this order (AddHour gives
    ''' them their sequences). An hour already in the log is replaced only with overwriteExisting.
    ''' With logAction, the database's event log tells it, with the reason. False when the hour is
    ''' there (and stays) or can't be written.
    ''' </summary>
    Function AddHour(hourUtc As Date, items As LogItems, overwriteExisting As Boolean, reason As String, logAction As Boolean, silent As Boolean) As Boolean

    ''' <summary>
    ''' Writes the items (those playing and next) to the station's billboard file
    ''' (StationSettings "Billboard.FilePath"): a line an item, with its time, media id and
    ''' title. Nothing is written when the station has no such file. False when it can't be written.
    ''' </summary>
    Function WriteBillboardFileAsync(items As LogItems) As Task(Of Boolean)

End Interface

''' <summary>
''' What a station's audio engine (QAE) is doing: whether it runs the log, in which mode, and the
''' hour of the log it is playing.
''' </summary>
Public Class QaeStateInfo
    Public Property IsRunning As Boolean
    Public Property Mode As DbCoreShared.QaeModeEnum
    Public Property CurrentHourDateTimeUtc As Date
    ''' <summary>
    ''' The show of the hour playing, as the Myriad Network last told it: its reference and title.
    ''' </summary>
    Public Property CurrentHourShowReference As String = ""
    Public Property CurrentHourShowTitle As String = ""
End Class

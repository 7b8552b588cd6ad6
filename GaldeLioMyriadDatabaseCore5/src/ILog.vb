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
    ''' A new log item (not yet in the log) that plays the media item.
    ''' </summary>
    Function GetNewLogItemFromMediaItem(mediaItem As MyriadMediaEngineCore5.MediaItem) As LogItem

End Interface

''' <summary>
''' What a station's audio engine (QAE) is doing: whether it runs the log, in which mode, and the
''' hour of the log it is playing.
''' </summary>
Public Class QaeStateInfo
    Public Property IsRunning As Boolean
    Public Property Mode As DbCoreShared.QaeModeEnum
    Public Property CurrentHourDateTimeUtc As Date
End Class

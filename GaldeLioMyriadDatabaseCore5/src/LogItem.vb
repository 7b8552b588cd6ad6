''' <summary>
''' What a log item is.
''' </summary>
Public Enum MyriadItemTypes
    Music = 0
    Advert = 1
End Enum

''' <summary>
''' NoMedia: a slot without media yet, such as an advert break before the adverts are merged.
''' </summary>
Public Enum LogItemStatusEnum
    Ok = 0
    NoMedia = 1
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

End Class

''' <summary>
''' An advert break of the Myriad Network and its lengths (SET LOG BLS).
''' </summary>
Public Class SplitBreak

    Public Property BreakDateTimeUtc As Date
    Public Property ShortestLength As TimeSpan
    Public Property LongestLength As TimeSpan
    Public Property PriorityLength As TimeSpan

End Class

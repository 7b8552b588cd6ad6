' Kept in GaldeLio.MyriadPlayoutCore5, the namespace its users import, though it lives here so
' that the database can read and write it.
Namespace Global.GaldeLio.MyriadPlayoutCore5

    ''' <summary>
    ''' An advert break of the Myriad Network and its lengths (SET LOG BLS).
    ''' </summary>
    Public Class SplitBreak

        Public Property BreakDateTimeUtc As Date
        Public Property ShortestLength As TimeSpan
        Public Property LongestLength As TimeSpan
        Public Property PriorityLength As TimeSpan

    End Class

End Namespace

' Kept in GaldeLio.MyriadPlayoutCore5, the namespace its users import, though it lives here so
' that the database can read and write it.
Namespace Global.GaldeLio.MyriadPlayoutCore5

    ''' <summary>
    ''' A split group of the Myriad Network and its lengths (SET CG INS).
    ''' </summary>
    Public Class SplitGroup

        Public Property GroupId As Integer
        Public Property GroupTitle As String = ""
        Public Property ShortestLength As TimeSpan
        Public Property LongestLength As TimeSpan
        Public Property PriorityLength As TimeSpan

    End Class

End Namespace

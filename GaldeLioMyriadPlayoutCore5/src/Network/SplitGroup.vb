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

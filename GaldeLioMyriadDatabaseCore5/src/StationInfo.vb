''' <summary>
''' A station of the database (a row of [Stations]).
''' </summary>
Public Class StationInfo

    Public Enum StationTypeEnum
        LocalOrNetwork = 0
    End Enum

    Public Property StationId As Integer
    Public Property StationName As String
    Public Property StationType As StationTypeEnum

    Public Overrides Function ToString() As String
        Return $"{StationId} ('{StationName}')"
    End Function

End Class

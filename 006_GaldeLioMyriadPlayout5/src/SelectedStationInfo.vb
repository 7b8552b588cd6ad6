Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5

''' <summary>
''' Wraps a StationInfo record and holds the pre-selection state of whether the record will be
''' included in the new server.
''' </summary>
Friend Class SelectedStationInfo

    Public Property StationInfo As StationInfo

    Public Property IsSelected As Boolean

    Public Property Settings As New MultiStation.MultiStationSettings

    Public ReadOnly Property Caption As String
        Get
            ' Returns Nothing while StationInfo is unset, because of the null-conditional;
            ' otherwise the record's ToString text.
            Return _StationInfo?.ToString
        End Get
    End Property

End Class

''' <summary>
''' What a station is opened for: Live, playing out its log.
''' </summary>
Public Enum StationUsageEnum
    Live
End Enum

''' <summary>
''' A station of the database (a row of [Stations]).
''' </summary>
Public Class StationInfo

    ''' <summary>
    ''' What a station is. Every station of a Myriad database is a broadcast (radio) station that
    ''' the playout program plays (a QAE station), so the callers' names are all the one type.
    ''' </summary>
    Public Enum StationTypeEnum
        Broadcast = 0
        StationTypeRadio = Broadcast
        QAE = Broadcast
        LocalOrNetwork = Broadcast
    End Enum

    Public Property StationId As Integer
    Public Property StationName As String
    Public Property StationType As StationTypeEnum
    ''' <summary>
    ''' Only an enabled station can be opened.
    ''' </summary>
    Public Property IsEnabled As Boolean = True
    ''' <summary>
    ''' A training station is opened without its links to the studio (OCP, the Myriad network).
    ''' </summary>
    Public Property IsTrainingStation As Boolean
    ''' <summary>
    ''' The station whose scheduling a child station shares; Nothing for a station of its own.
    ''' </summary>
    Public Property ParentStationId As Integer?

    ''' <summary>
    ''' The station whose scheduling (and station attributes) this one uses: its parent's, or its
    ''' own.
    ''' </summary>
    Public ReadOnly Property FamilyStationId As Integer
        Get
            Return If(ParentStationId, StationId)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"{StationId} ('{StationName}')"
    End Function

End Class

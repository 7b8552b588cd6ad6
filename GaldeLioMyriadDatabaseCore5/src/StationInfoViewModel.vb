''' <summary>
''' A station as a list of stations shows it: the station, who controls it on air, its logo and
''' its parent station.
''' </summary>
Public Class StationInfoViewModel

    Public Sub New(model As StationInfo)
        Me.Model = model
    End Sub

    Public ReadOnly Property Model As StationInfo

    ''' <summary>
    ''' The location controlling the station on air (MyriadDatabaseBase.ReadOnAirController);
    ''' Nothing when none does.
    ''' </summary>
    Public Property OnAirInformation As LocationInfo

    ''' <summary>
    ''' MyriadDatabaseBase.GetStationLogoFilename; "" when there is none.
    ''' </summary>
    Public Property StationLogoFilename As String = ""

    Public Property ParentStation As StationInfoViewModel

End Class

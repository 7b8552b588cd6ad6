''' <summary>
''' A play log as the reports show it: the log, its item's title, and the names of where it was
''' played, which the report fills in from the database.
''' </summary>
Public Class PlayLogItemViewModel

    Public Sub New(playLog As PlayLogItem)
        Me.PlayLog = playLog
    End Sub

    Public ReadOnly Property PlayLog As PlayLogItem

    Public ReadOnly Property ItemTitle As String
        Get
            Return If(PlayLog.MediaItem?.ItemTitle, "")
        End Get
    End Property

    Public Property FirstArtistName As String = ""

    Public Property StationName As String = ""

    Public Property LocationName As String = ""

    Public Property LocationNetworkName As String = ""

    ''' <summary>
    ''' The on-air mode in words ("Controller, Client"); "" when none.
    ''' </summary>
    Public ReadOnly Property OnAirCaption As String
        Get
            Return If(PlayLog.OnAirMode = PlayLogItem.OnAirModeFlags.None, "", PlayLog.OnAirMode.ToString())
        End Get
    End Property

    Public ReadOnly Property StartDateLocal As Date
        Get
            Return PlayLog.StartDateTimeUtc.ToLocalTime()
        End Get
    End Property

End Class

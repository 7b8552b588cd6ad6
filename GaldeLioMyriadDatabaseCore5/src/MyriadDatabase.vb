Imports GaldeLio.Directory5

''' <summary>
''' A Myriad database on the SQL Server (its tables: Common5's MyriadDatabase.sql). Once opened
''' by name it gives the stations and each station's log (<see cref="MyriadDatabaseBase"/>), the
''' media and the database's settings.
''' </summary>
Partial Public Class MyriadDatabase
    Inherits MyriadDatabaseBase

    ''' <summary>
    ''' The database's own events, logged to the directory by whoever handles LogActionEvent
    ''' (EventItem.EventSubType of the Myriad Playout area).
    ''' </summary>
    Public Enum LogActionEnum
        <ComponentModel.Description("Log hours scheduled")> LogScheduled = 30
        <ComponentModel.Description("Log hours removed")> LogHoursRemoved = 31
        <ComponentModel.Description("Log hour added")> LogHourAdded = 32
    End Enum

    ''' <summary>
    ''' The database did something worth a line in the directory's event log.
    ''' </summary>
    Public Event LogActionEvent(sender As MyriadDatabase, logItem As EventItem)

    ''' <summary>
    ''' mediaEngineSettings are those of the media engine that plays the media (MediaEngineSettings);
    ''' the database code reads none of them, so Nothing will do.
    ''' </summary>
    Public Sub New(mediaEngineSettings As MediaEngineSettings, fileLocations As SharedSettings.FileLocationsClass)
        MyBase.New(fileLocations)
        Me.MediaEngineSettings = mediaEngineSettings
        Media = New MyriadMedia(Me)
        DatabaseSettings = New DatabaseSettings(Me)
    End Sub

    Public ReadOnly Property Media As MyriadMedia
    Public ReadOnly Property MediaEngineSettings As MediaEngineSettings
    Public ReadOnly Property DatabaseSettings As DatabaseSettings

    ''' <summary>
    ''' The highest media id (DatabaseSettings.Media.MaxMediaId).
    ''' </summary>
    Public ReadOnly Property MaxMediaId As Integer
        Get
            Return DatabaseSettings.Media.MaxMediaId
        End Get
    End Property

    ''' <summary>
    ''' Tells LogActionEvent.
    ''' </summary>
    Friend Sub LogAction(action As LogActionEnum, details As String)
        RaiseEvent LogActionEvent(Me, New EventItem(SecurityLogging.ApplicationAreaEnum.MyriadPlayout, action, details, EventItem.DirectoryEventStatusEnum.OK))
    End Sub

#Region "windows"

    ''' <summary>
    ''' Shows the database's settings ([Settings], by name) to edit; True when they were saved.
    ''' </summary>
    Public Function DisplaySettings() As Boolean
        Dim rows = DatabaseSettings.ReadAll().Select(Function(s) New GridEditorWindow.NameValueRow With {.Name = s.Key, .Value = s.Value}).ToList()
        Dim window As New GridEditorWindow("Database Settings", rows)
        If Not window.ShowDialog().GetValueOrDefault() Then Return False
        For Each row As GridEditorWindow.NameValueRow In window.Rows.OfType(Of GridEditorWindow.NameValueRow)().Where(Function(r) r.Name > "")
            DatabaseSettings.Setting(row.Name, "") = row.Value
        Next
        Return True
    End Function

    ''' <summary>
    ''' Shows the station attributes of every station family to edit; True when they were saved.
    ''' </summary>
    Public Function DisplayStationAttributes(owner As Windows.Window) As Boolean
        Dim rows = ReadStationAttributes(-1, -1, -1, False)
        If rows Is Nothing Then Return False
        Dim window As New GridEditorWindow("Station Attributes", rows.ToList()) With {.Owner = owner}
        If Not window.ShowDialog().GetValueOrDefault() Then Return False
        Return WriteStationAttributes(window.Rows.OfType(Of StationAttribute)().ToList(), False)
    End Function

#End Region

End Class

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo

''' <summary>
''' The Smart Info tile: what the station's Smart Info engine (index: the station's id) shows
''' of its item, and its weather report.
''' </summary>
Public Class SmartInfoView
    Implements IViewTileStation

    Private ReadOnly _Engines As SmartInfoEngines
    ''' <summary>
    ''' WithEvents, so assigning another engine moves the subscription of EngineChanged to it.
    ''' </summary>
    Private WithEvents _Engine As SmartInfoEngine

    Public Sub New(engines As SmartInfoEngines)
        InitializeComponent()
        _Engines = engines
    End Sub

    ''' <summary>
    ''' The engine's index: the locked station's id, else the tile's station's.
    ''' </summary>
    Public ReadOnly Property EngineIndex As Integer
        Get
            ' E.g. locked to 3 on station 5 gives 3; not locked (-1) gives 5.
            Return If(LockToStationId >= 0, LockToStationId, StationId)
        End Get
    End Property

    Private Sub ShowInfo()
        ' With no engine, every text is blank.
        Dim info = _Engine?.SmartInfo
        TitleText.Text = If(info?.ItemTitle, "")
        DescriptionText.Text = If(info?.ItemDescription, "")
        Dim w = _Engine?.SmartInfoWeatherReport
        ' The temperature is rounded to whole degrees by the "0" format, e.g. 21.6 shows as 22°C.
        WeatherText.Text = If(w Is Nothing, "", $"{w.Location}: {w.Summary}, {w.TemperatureCelsius:0}°C")
    End Sub

    Private Sub EngineChanged(sender As SmartInfoEngine, e As EventArgs) Handles _Engine.SmartInfoChanged, _Engine.SmartInfoUpdated, _Engine.SmartInfoWeatherChanged
        ' Engine events may arrive off the UI thread, so the refresh is queued on the dispatcher.
        Dispatcher.BeginInvoke(New Action(AddressOf ShowInfo))
    End Sub

#Region "IViewTile"

    Public Property StationId As Integer = -1 Implements IViewTileStation.StationId
    Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
    Public Overrides ReadOnly Property TileTitle As String
        Get
            Return "Smart Info"
        End Get
    End Property

    Public Overrides Sub StartTile()
        ' A negative index leaves the tile with no engine; the index is read at start, so a later
        ' change of station needs another StartTile.
        _Engine = If(EngineIndex < 0, Nothing, _Engines?.GetEngine(EngineIndex, EngineIndex, True))
        ShowInfo()
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        ' Clearing the WithEvents field removes the engine's three handlers.
        _Engine = Nothing
    End Sub

    Public Overrides Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        Dim id As Integer
        ' A missing or non-numeric value gives -1, not locked.
        LockToStationId = If(Integer.TryParse(x?.Element("lockToStationId")?.Value, id), id, -1)
        Return True
    End Function

    Public Overrides Function GetXml() As XElement
        ' Writes the element that SetXml reads back.
        Return New XElement("smartInfoSettings", New XElement("lockToStationId", LockToStationId))
    End Function

#End Region

End Class

Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' What the log-side tiles (log, dashboard, segue editor) share: a tile of a station, given the
''' database and the station's QAE. A change of them calls OnSourceChanged.
''' </summary>
Public Class LogSideTile
    Inherits System.Windows.Controls.UserControl
    Implements IViewTileQae, IViewTileDatabase

    Private _MyriadDatabase As MyriadDatabase
    Private _StationId As Integer = -1
    Private _Qae As QnxtAudioEngine
    Private _MetricsWatcher As ViewWatcher

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
    Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId

    Public Overridable ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            If _MetricsWatcher Is Nothing Then _MetricsWatcher = New ViewWatcher(Me)
            Return _MetricsWatcher
        End Get
    End Property

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            _MyriadDatabase = value
            OnSourceChanged()
        End Set
    End Property

    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            _StationId = value
            OnSourceChanged()
        End Set
    End Property

    Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
        Get
            Return _Qae
        End Get
        Set(value As QnxtAudioEngine)
            Dim old As QnxtAudioEngine = _Qae
            _Qae = value
            OnQaeChanged(old, value)
        End Set
    End Property

    ''' <summary>
    ''' The database or station changed.
    ''' </summary>
    Protected Overridable Sub OnSourceChanged()
    End Sub

    ''' <summary>
    ''' The QAE changed: unhook the old one's events, hook the new one's.
    ''' </summary>
    Protected Overridable Sub OnQaeChanged(oldQae As QnxtAudioEngine, newQae As QnxtAudioEngine)
    End Sub

    ''' <summary>
    ''' Runs on the tile's thread (the QAE's events come from others).
    ''' </summary>
    Protected Sub OnTileThread(action As Action)
        Dispatcher.InvokeAsync(action)
    End Sub

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IXMLStorable.SetXml
        Dim lockTo As String = x?.Attribute(NameOf(LockToStationId))?.Value
        If lockTo IsNot Nothing Then LockToStationId = CInt(lockTo)
        Return True
    End Function

    Public Function GetXml() As XElement Implements IXMLStorable.GetXml
        Return New XElement("Settings", New XAttribute(NameOf(LockToStationId), LockToStationId))
    End Function

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        CurrentUser = Nothing
    End Sub

    Public Overridable Sub StartTile() Implements IViewTile.StartTile
        OnSourceChanged()
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        StopTile(False)
        StartTile()
    End Sub

    ''' <summary>
    ''' Unloading (the tile is torn down): lets go of the QAE and the database.
    ''' </summary>
    Public Overridable Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        If Not unloading Then Return
        Qae = Nothing
        MyriadDatabase = Nothing
    End Sub

End Class

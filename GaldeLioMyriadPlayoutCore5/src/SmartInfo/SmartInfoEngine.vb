Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace SmartInfo

    ''' <summary>
    ''' What the Smart Info tiles show about an item.
    ''' </summary>
    <DataContract>
    Public Class SmartInfoItem
        <DataMember> Public Property StationId As Integer
        <DataMember> Public Property MediaId As Integer
        <DataMember> Public Property ItemTitle As String = ""
        <DataMember> Public Property ItemDescription As String = ""
    End Class

    ''' <summary>
    ''' Whether an engine fetches more about its items even when no tile shows them
    ''' (ItemInfoEnabled), and whether what it fetches is kept with the items (StoreItemInfo).
    ''' </summary>
    Public Class SmartInfoDownloadManager
        Public Property ItemInfoEnabled As Boolean
        Public Property StoreItemInfo As Boolean
    End Class

    ''' <summary>
    ''' Finds the information about the items it is given to show, and reports it by its events.
    ''' </summary>
    Public Class SmartInfoEngine

#Region "Events"

        Public Class SmartInfoChangedEventArgs
            Inherits EventArgs
            Public ReadOnly Property SmartInfo As SmartInfoItem
            Public Sub New(info As SmartInfoItem)
                _SmartInfo = info
            End Sub
        End Class

        Public Class SmartInfoWeatherChangedEventArgs
            Inherits EventArgs
            Public ReadOnly Property SmartInfoWeatherReport As WeatherReport
            Public Sub New(report As WeatherReport)
                _SmartInfoWeatherReport = report
            End Sub
        End Class

        ''' <summary>
        ''' Another item is shown.
        ''' </summary>
        Public Event SmartInfoChanged(sender As SmartInfoEngine, e As SmartInfoChangedEventArgs)
        ''' <summary>
        ''' The item shown is shown again (its information re-read).
        ''' </summary>
        Public Event SmartInfoUpdated(sender As SmartInfoEngine, e As SmartInfoChangedEventArgs)
        Public Event SmartInfoWeatherChanged(sender As SmartInfoEngine, e As SmartInfoWeatherChangedEventArgs)

#End Region

#Region "Fields"

        Private _SmartInfo As SmartInfoItem
        Private _SmartInfoWeatherReport As WeatherReport

#End Region

#Region "Constructors"

        Public Sub New(engineIndex As Integer, stationId As Integer)
            Me.EngineIndex = engineIndex
            Me.StationId = stationId
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property EngineIndex As Integer
        Public ReadOnly Property DownloadManager As New SmartInfoDownloadManager
        Public Property StationId As Integer

        Public ReadOnly Property SmartInfo As SmartInfoItem
            Get
                Return _SmartInfo
            End Get
        End Property

        Public Property SmartInfoWeatherReport As WeatherReport
            Get
                Return _SmartInfoWeatherReport
            End Get
            Set(value As WeatherReport)
                _SmartInfoWeatherReport = value
                RaiseEvent SmartInfoWeatherChanged(Me, New SmartInfoWeatherChangedEventArgs(value))
            End Set
        End Property

#End Region

#Region "Display"

        ''' <summary>
        ''' Shows the media item's information.
        ''' </summary>
        Public Function DisplayMediaItemAsync(item As MediaItem, forceUpdate As Boolean, silentMode As Boolean) As Task
            EnterMethod2(DebugMode.Maximum, $"media id {item?.MediaId}")
            If item Is Nothing Then
                ClearDisplay()
            Else
                SetSmartInfo(New SmartInfoItem With {.StationId = StationId, .MediaId = item.MediaId, .ItemTitle = item.ItemTitle, .ItemDescription = item.ItemDescription}, forceUpdate)
            End If
            ExitMethod2(DebugMode.Maximum)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Shows the log item's information.
        ''' </summary>
        Public Function DisplayLogItemAsync(stationId As Integer, item As LogItem, forceUpdate As Boolean, silentMode As Boolean) As Task
            EnterMethod2(DebugMode.Maximum, $"media id {item?.MediaId}")
            If item Is Nothing Then
                ClearDisplay()
            Else
                SetSmartInfo(New SmartInfoItem With {.StationId = stationId, .MediaId = item.MediaId, .ItemTitle = item.ItemTitle}, forceUpdate)
            End If
            ExitMethod2(DebugMode.Maximum)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' After the settings changed (the servers the information comes from): shows the item
        ''' shown again, re-read.
        ''' </summary>
        Public Sub SetupInternetServices(silentMode As Boolean)
            If _SmartInfo IsNot Nothing Then SetSmartInfo(_SmartInfo, True)
        End Sub

        ''' <summary>
        ''' Shows nothing.
        ''' </summary>
        Public Sub ClearDisplay()
            If _SmartInfo Is Nothing Then Return
            _SmartInfo = Nothing
            RaiseEvent SmartInfoChanged(Me, New SmartInfoChangedEventArgs(Nothing))
        End Sub

        Private Sub SetSmartInfo(info As SmartInfoItem, forceUpdate As Boolean)
            Dim same As Boolean = _SmartInfo IsNot Nothing AndAlso _SmartInfo.MediaId = info.MediaId
            If same AndAlso Not forceUpdate Then Return
            _SmartInfo = info
            If same Then
                RaiseEvent SmartInfoUpdated(Me, New SmartInfoChangedEventArgs(info))
            Else
                RaiseEvent SmartInfoChanged(Me, New SmartInfoChangedEventArgs(info))
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The application's Smart Info engines, by their index.
    ''' </summary>
    Public Class SmartInfoEngines

        Public ReadOnly Property Engines As New Dictionary(Of Integer, SmartInfoEngine)

        Private ReadOnly _Settings As DatabaseSettings.SmartInfoSettings
        Private ReadOnly _DownloadItemInformation As Boolean

        ''' <summary>
        ''' Engines over the database; downloadItemInformation: each engine fetches more about its
        ''' items even when no tile shows them.
        ''' </summary>
        Public Sub New(database As MyriadDatabase, settings As DatabaseSettings.SmartInfoSettings, downloadItemInformation As Boolean)
            _Settings = settings
            _DownloadItemInformation = downloadItemInformation
        End Sub

        ''' <summary>
        ''' The engine with the index, made for the station when there is none yet.
        ''' </summary>
        Public Function GetEngine(engineIndex As Integer, stationId As Integer, silentMode As Boolean) As SmartInfoEngine
            Dim engine As SmartInfoEngine = Nothing
            If Not Engines.TryGetValue(engineIndex, engine) Then
                engine = New SmartInfoEngine(engineIndex, stationId)
                engine.DownloadManager.ItemInfoEnabled = _DownloadItemInformation
                engine.DownloadManager.StoreItemInfo = _Settings IsNot Nothing AndAlso _Settings.StoreItemInfo
                Engines.Add(engineIndex, engine)
            End If
            Return engine
        End Function

    End Class

End Namespace

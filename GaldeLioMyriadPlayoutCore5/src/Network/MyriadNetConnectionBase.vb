Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutStatus5

''' <summary>
''' A station's link to a Myriad Network server (MyriadNetConnection: splits and advert breaks)
''' or to an On-air Control Panel (OcpConnection), over TCP through TCPConnection. Messages are
''' text, each ended by a NUL; the server's messages that start with "-" are dropped.
''' <list type="number">
''' <item>RequestConnection connects to Settings' effective address and port, when Settings are
''' enabled. Whenever the server closes the link, TCPConnection connects again, until
''' ReleaseConnection.</item>
''' <item>The server greets with "+CONNECTED info": HelloReceived. The link answers
''' "HELLO stationId".</item>
''' <item>The server confirms with "+CONFIRMED": Confirmed (IsConnected), this station has
''' control and DoControlGrantedWork runs. DoControlEndedWork runs when a confirmed link ends.</item>
''' <item>The server's other messages go to DoProcessRecievedMessageWork; SendMessage sends one.</item>
''' </list>
''' Every change of Status is raised as StatusChangedEvent.
''' </summary>
Public MustInherit Class MyriadNetConnectionBase

#Region "Nested types"

    Public Enum NetworkTypeEnum
        Standard
        Ocp
        ClientServer
        SharkClientServer
    End Enum

    ''' <summary>
    ''' Each state includes the ones before it. The first three are TCPConnection's.
    ''' </summary>
    Public Enum StatusEnum
        Disconnected = TCPConnection.StatusEnum.Disconnected
        Connecting = TCPConnection.StatusEnum.Connecting
        Connected = TCPConnection.StatusEnum.Connected
        HelloReceived
        Confirmed
    End Enum

    ''' <summary>
    ''' What a station is playing, as the links send it and the OnAir commands read and set it.
    ''' </summary>
    Public Class StationCurrentInformation

        Public Class ShowInformationClass
            Public Property Reference As String = ""
            Public Property Title As String = ""
        End Class

        ''' <summary>
        ''' The current log item, then the next ones. Lock it while it is changed or read.
        ''' </summary>
        Public ReadOnly Property CurrentOcpLogItems As New LogItems

        Public ReadOnly Property ShowInformation As New ShowInformationClass

    End Class

#End Region

#Region "Shared"

    ''' <summary>
    ''' How many items after the current one SendCurrentAndNextLogItems sends.
    ''' </summary>
    Public Shared Property SendNextItemsCount As Integer = 1

    ''' <summary>
    ''' How many hours of the log, from the current item's hour, UpdateCurrentAndNextLogItems
    ''' looks through for the next items.
    ''' </summary>
    Public Shared Property NumberHoursToCheck As Integer = 1

    Private Shared ReadOnly _StationCurrentInfos As New Dictionary(Of Integer, StationCurrentInformation)

    ''' <summary>
    ''' The station's current information, made empty the first time it is asked for.
    ''' </summary>
    Public Shared Function GetStationCurrentInfo(stationId As Integer) As StationCurrentInformation
        SyncLock _StationCurrentInfos
            Dim info As StationCurrentInformation = Nothing
            If Not _StationCurrentInfos.TryGetValue(stationId, info) Then
                info = New StationCurrentInformation
                _StationCurrentInfos.Add(stationId, info)
            End If
            Return info
        End SyncLock
    End Function

    ''' <summary>
    ''' Makes the engine's station's CurrentOcpLogItems its current item's log item (its first
    ''' active item not completed) and the SendNextItemsCount log items with media after it, within
    ''' NumberHoursToCheck hours; empty when the engine has no current item.
    ''' </summary>
    Public Shared Sub UpdateCurrentAndNextLogItems(qae As QnxtAudioEngine)
        EnterMethod2(DebugMode.Normal, $"station {qae.StationId}")
        Dim current As LogItem = qae.ActiveItems.GetAllItems().FirstOrDefault(Function(i) Not i.IsCompleted)?.LogItem
        Dim log As MyriadLog = If(current Is Nothing, Nothing, qae.FullLog)
        Dim found As New List(Of LogItem)
        If log IsNot Nothing Then
            Dim fromSequence As LogItemSequence = current.ItemSequence
            Dim toSequence As LogItemSequence = MyriadLog.GetSequenceWithLastIndex(fromSequence.HourStartDateTimeUtc.AddHours(Math.Max(1, NumberHoursToCheck) - 1))
            found.Add(current)
            found.AddRange(If(log.ReadItems(New LogItemSequence(fromSequence.Value + 1), toSequence, LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", True), New LogItems).
                           Where(Function(i) i.ItemStatus = LogItemStatusEnum.Ok AndAlso i.MediaId <> 0).Take(SendNextItemsCount))
        End If
        Dim items As LogItems = GetStationCurrentInfo(qae.StationId).CurrentOcpLogItems
        SyncLock items
            items.Clear()
            items.AddRange(found)
        End SyncLock
        ExitMethod2(DebugMode.Normal, $"{found.Count} items")
    End Sub

#End Region

#Region "Properties"

    Public Event StatusChangedEvent(sender As MyriadNetConnectionBase, newStatus As StatusEnum)

    Protected _Watcher As Metrics.ObjectWatcher

    Private WithEvents _TcpConnection As TCPConnection

    Public ReadOnly Property StationId As Integer

    Public MustOverride ReadOnly Property NetworkType As NetworkTypeEnum

    ''' <summary>
    ''' Where to connect (the station's settings for this link).
    ''' </summary>
    Public Property Settings As StationConnectionSettings

    ''' <summary>
    ''' The station's on-air control, when it has one (Nothing when not).
    ''' </summary>
    Public Property OnAirControl As OnAirControl

    Private _Status As StatusEnum
    ''' <summary>
    ''' Raises StatusChangedEvent on a change; leaving Confirmed runs DoControlEndedWork, reaching it
    ''' runs DoControlGrantedWork.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Private Set(value As StatusEnum)
            If _Status = value Then Return
            Dim wasConfirmed As Boolean = (_Status = StatusEnum.Confirmed)
            _Status = value
            RaiseEvent StatusChangedEvent(Me, value)
            If wasConfirmed Then DoControlEndedWork()
            If value = StatusEnum.Confirmed Then DoControlGrantedWork()
        End Set
    End Property

    ''' <summary>
    ''' The server has confirmed this station: it has control.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return Status = StatusEnum.Confirmed
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(stationId As Integer)
        Me.StationId = stationId
        _Watcher = New Metrics.ObjectWatcher(Me)
    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Connects (and keeps connecting) to the server in Settings, when they are enabled.
    ''' </summary>
    Public Sub RequestConnection(silentMode As Boolean)
        EnterMethod2(DebugMode.Normal)
        If Settings Is Nothing OrElse Not Settings.EffectiveEnabled Then
            ExitMethod2(DebugMode.Normal, "not enabled")
            Return
        End If
        If _TcpConnection Is Nothing Then _TcpConnection = New TCPConnection(DebugMode.Off)
        _TcpConnection.StartConnectionAsync(Settings.EffectiveComputerAddress, Settings.EffectiveComputerPort, silentMode)
        _Watcher.TrackEvent("RequestConnection")
        ExitMethod2(DebugMode.Normal, $"{Settings.EffectiveComputerAddress}:{Settings.EffectiveComputerPort}")
    End Sub

    ''' <summary>
    ''' Disconnects from the server and stops connecting again.
    ''' </summary>
    Public Sub ReleaseConnection()
        EnterMethod2(DebugMode.Normal)
        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
            _TcpConnection = Nothing
        End If
        Status = StatusEnum.Disconnected
        ExitMethod2(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' The station is closing.
    ''' </summary>
    Public Sub Shutdown()
        ReleaseConnection()
    End Sub

    Private Sub _TcpConnection_StatusChanged(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.StatusChanged
        Status = CType(sender.Status, StatusEnum)
    End Sub

    Private Sub _TcpConnection_ServerInformationRecieved(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.ServerInformationRecieved
        Status = StatusEnum.HelloReceived
        SendMessage("HELLO " & ToInvariantString(StationId))
    End Sub

    Private Sub _TcpConnection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageReceived
        If e.MessageText.StartsWith("+CONFIRMED", StringComparison.InvariantCultureIgnoreCase) Then
            Status = StatusEnum.Confirmed
        ElseIf Not e.MessageText.StartsWith("+") Then
            DoProcessRecievedMessageWork(e.MessageText)
        End If
    End Sub

#End Region

#Region "Messages"

    ''' <summary>
    ''' The server has confirmed this station (Status Confirmed).
    ''' </summary>
    Protected MustOverride Sub DoControlGrantedWork()

    ''' <summary>
    ''' A confirmed link has ended.
    ''' </summary>
    Protected MustOverride Sub DoControlEndedWork()

    ''' <summary>
    ''' A message from the server, other than the link's own (+CONNECTED, +CONFIRMED).
    ''' </summary>
    Protected MustOverride Sub DoProcessRecievedMessageWork(messageText As String)

    ''' <summary>
    ''' Sends one message to the server; False when there is no connection or it failed.
    ''' </summary>
    Protected Function SendMessage(text As String) As Boolean
        Dim tcp As TCPConnection = _TcpConnection
        Return tcp IsNot Nothing AndAlso tcp.SendMessage(text, True)
    End Function

    ''' <summary>
    ''' Sends the station's current show: "SET LOG CURRENTHOUR,reference|title".
    ''' </summary>
    Public Sub SendCurrentHourInfo()
        With GetStationCurrentInfo(StationId).ShowInformation
            SendMessage($"SET LOG CURRENTHOUR,{.Reference}|{.Title}")
        End With
    End Sub

    ''' <summary>
    ''' Sends the station's current log item and the SendNextItemsCount after it:
    ''' "SET LOG CURRENTITEMS,mediaId|title,mediaId|title...".
    ''' </summary>
    Public Sub SendCurrentAndNextLogItems()
        Dim items As LogItems = GetStationCurrentInfo(StationId).CurrentOcpLogItems
        Dim text As String = "SET LOG CURRENTITEMS"
        SyncLock items
            For Each item As LogItem In items.Take(1 + SendNextItemsCount)
                text &= $",{ToInvariantString(item.MediaId)}|{item.ItemTitle}"
            Next
        End SyncLock
        SendMessage(text)
    End Sub

#End Region

End Class

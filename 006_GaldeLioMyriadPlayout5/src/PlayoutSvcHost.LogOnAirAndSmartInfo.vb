' Exposes the playout host's log, on-air control and SmartInfo operations through several service
' contracts. Each operation checks its inputs and the shared log or SmartInfo engine first, and
' turns a missing object or bad input into a WebFaultException carrying an HTTP status. The
' asynchronous log calls are blocked on, so callers get a plain result. SmartInfo engine events
' push updates to subscribed clients on a background task, with at most one item send and one
' weather send running at a time. Subscribers whose callback throws are collected and removed
' after each push.
#Region " Imports "

Imports System.ComponentModel
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.SmoothStream5
Imports CsvHelper
#End Region

Partial Public Class PlayoutSvcHost
  Implements INotifyPropertyChanged 'for MVVM
  Implements IPlayoutDuplexSvc
  Implements IPlayoutSimpleSvc

#Region " Shared Properties and Methods "

Private _MetricsWatcher As New ObjectWatcher(Me)
#End Region

#Region " Shared Members "

''' <summary>
''' Stays -1 unless the constructor that takes a station id is used; being ReadOnly, it can only be
''' assigned in a constructor.
''' </summary>
Public ReadOnly MultiStationId As Int32 = -1
Private _StationId As Int32 = 0

#End Region


#Region " Constructor "

  ''' <summary>
  ''' Private, so code outside the class cannot create a host without the settings, database and
  ''' engines.
  ''' </summary>
  Private Sub New()

  End Sub

  ''' <summary>
  ''' Leaves MultiStationId at its default of -1.
  ''' </summary>
  Public Sub New(playoutSettings As PlayoutSettings, database As GaldeLio.MyriadDatabaseCore5.MyriadDatabase, mediaEngine As MediaEngine, smartInfoEngine As SmartInfoEngine)
    _PlayoutSettings = playoutSettings
    _MyriadDatabase = database
    _MediaEngine = mediaEngine
    _SmartInfoEngine = smartInfoEngine
  End Sub

  ''' <summary>
  ''' Same wiring as the four-argument constructor, and also fixes the station id for the lifetime
  ''' of the instance.
  ''' </summary>
  Public Sub New(playoutSettings As PlayoutSettings, database As GaldeLio.MyriadDatabaseCore5.MyriadDatabase, mediaEngine As MediaEngine, multiStationId As Int32, smartInfoEngine As SmartInfoEngine)
    _PlayoutSettings = playoutSettings
    _MyriadDatabase = database
    _MediaEngine = mediaEngine
    Me.MultiStationId = multiStationId
    _SmartInfoEngine = smartInfoEngine
  End Sub

#End Region


#Region " Subscriber Management "

#End Region


#Region " Play Controls "

#End Region


#Region " Log Controls "

  ''' <summary>
  ''' Validation runs before the log is touched: a start of zero or less gives 400, an end of 0
  ''' means "just the start hour", a start after the end gives 400, and no log gives 409. For
  ''' example, start 5 and end 0 becomes 5 to 5, while start 7 and end 5 is rejected.
  ''' </summary>
  Public Function LogReadDisplayItems(startSequenceBase As Integer, endSequenceBase As Integer) As LogItems Implements IPlayoutSvcNovel.LogReadDisplayItems
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")
    MetricsWatcher.TrackEvent("LogReadDisplayItems")
    If startSequenceBase <= 0 Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No start sequence")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no start specified"), HttpStatusCode.BadRequest)
    End If
    If endSequenceBase = 0 Then
      endSequenceBase = startSequenceBase
    End If
    If startSequenceBase > endSequenceBase Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "start was greater than the end")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("the start was after the end"), HttpStatusCode.BadRequest)
    End If
    If _MyriadLog Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No log")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no log available"), HttpStatusCode.Conflict)
    End If


    ' The range runs from index 0 of the start base to MyriadLog.SequenceLastHourIndex of the end
    ' base, so both end hours are covered. GetAwaiter.GetResult blocks this call and rethrows the
    ' task's own exception rather than an AggregateException.
    Dim ActualResult = _MyriadLog.ReadDisplayItemsAsync(New LogItemSequence(startSequenceBase, 0), New LogItemSequence(endSequenceBase, MyriadLog.SequenceLastHourIndex), True).GetAwaiter.GetResult

    ' A null result is passed back as Nothing, not as an empty collection, so clients must handle
    ' both.
    If ActualResult Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "result: no items found")
      Return Nothing
    Else
      ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: number items:{ActualResult.LogItems.Count.ToString}")
      Return ActualResult.LogItems
    End If
  End Function

  ''' <summary>
  ''' Uses the same checks and defaulting as LogReadDisplayItems, but passes the plain hour bases
  ''' and populateMissingSequences to the log. It returns the log's collection directly instead of
  ''' unwrapping a LogItems property.
  ''' </summary>
  Public Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As LogItems Implements IPlayoutSvcNovel.LogReadDisplayItemsForHours
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")
    MetricsWatcher.TrackEvent("LogReadDisplayItemsForHours")
    If startSequenceBase <= 0 Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No start sequence")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no start specified"), HttpStatusCode.BadRequest)
    End If
    If endSequenceBase = 0 Then
      endSequenceBase = startSequenceBase
    End If
    If startSequenceBase > endSequenceBase Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "start was greater than the end")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("the start was after the end"), HttpStatusCode.BadRequest)
    End If
    If _MyriadLog Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No log")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no log available"), HttpStatusCode.Conflict)
    End If

    Dim ActualResult = _MyriadLog.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, populateMissingSequences, True).GetAwaiter.GetResult

    If ActualResult Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "result: no items found")
      Return Nothing
    Else
      ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: number items:{ActualResult.Count.ToString}")
      Return ActualResult
    End If
  End Function

  Public Function LogSetItemChainType(logReference As Integer, chainType As LogItemChainTypeEnum) As Boolean Implements IPlayoutSvcNovel.LogSetItemChainType
    ___BRDebug.EnterMethod2(DebugMode.Normal, $"logReference: {logReference.ToString}, chainType: {chainType.ToString}")
    ' The chain type is recorded as an event property, so metrics can be split by the value
    ' requested.
    MetricsWatcher.TrackEvent("LogSetItemChainType", GaldeLio.Common5.Metrics.GetPropertiesFromPairsArray("chainType", chainType.ToString), Nothing)
    If _MyriadLog Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No database/log")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
    End If


    With _MyriadLog
      ' The numeric reference is resolved to a sequence first; a SequenceBase of 0 is the "not
      ' found" marker. That case is reported as 409 rather than 404.
      Dim ItemSequence As LogItemSequence = .ReadItemSequence(logReference)
      If ItemSequence.SequenceBase = 0 Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "item not found")
        Throw New WebFaultException(Of ErrorData)(New ErrorData("item not found"), HttpStatusCode.Conflict)
      End If
      Dim ActualResult As Boolean = .SetItemChainTypeAsync(ItemSequence, chainType, True).GetAwaiter.GetResult()
      ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: {ActualResult.ToString}")
      Return ActualResult
    End With

  End Function

#End Region


#Region " OnAirControl API "

  ''' <summary>
  ''' Shared by the duplex and simple contracts. The null-conditional check makes a missing log and
  ''' a missing OnAir control both give the same 409 fault.
  ''' </summary>
  Private Function OnAirControlGetStatusInternal() As OnAirControl.StatusEnum

    ___BRDebug.EnterMethod2(DebugMode.Normal, "")
    If _MyriadLog?.OnAirControl Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No OnAir Control")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("No OnAir control system"), HttpStatusCode.Conflict)
    End If

    Dim ActualResult As OnAirControl.StatusEnum = _MyriadLog.OnAirControl.Status
    ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: {ActualResult}")
    Return ActualResult
  End Function
  ''' <summary>
  ''' The duplex contract gets the enum value itself; its metric name differs from the string
  ''' variant's, so the two are counted separately.
  ''' </summary>
  Private Function OnAirControlGetStatusEx() As OnAirControl.StatusEnum Implements IPlayoutDuplexSvc.OnAirControlGetStatus
    MetricsWatcher.TrackEvent("OnAirControlGetStatus")
    Return OnAirControlGetStatusInternal()
  End Function
  ''' <summary>
  ''' The simple contract receives the enum member's name as text.
  ''' </summary>
  Private Function OnAirControlGetStatus() As String Implements IPlayoutSimpleSvc.OnAirControlGetStatus
    MetricsWatcher.TrackEvent("OnAirControlGetStatusAsString")
    Return OnAirControlGetStatusInternal.ToString()
  End Function
  Private Function OnAirControlRequestNovel() As Boolean Implements IPlayoutSvcBase.OnAirControlRequest
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")
    MetricsWatcher.TrackEvent("OnAirControlRequest")
    If _MyriadLog?.OnAirControl Is Nothing Then
      ___BRDebug.ExitMethod2(DebugMode.Normal, "No OnAir Control")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("No OnAir control system"), HttpStatusCode.Conflict)
    End If

    ' The request is always made with the Pause reason, and the Boolean from RequestOnAirControl
    ' is returned unchanged.
    Dim ActualResult As Boolean = _MyriadLog.OnAirControl.RequestOnAirControl(reason:=OnAirControl.RequestReasonEnum.Pause)
    ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: {ActualResult}")
    Return ActualResult
  End Function
  Private Function OnAirControlRelease() As Boolean Implements IPlayoutSvcBase.OnAirControlRelease
      ___BRDebug.EnterMethod2(DebugMode.Normal, "")
      MetricsWatcher.TrackEvent("OnAirControlRelease")
      If _MyriadLog?.OnAirControl Is Nothing Then
        ___BRDebug.ExitMethod2(DebugMode.Normal, "No OnAir Control")
        Throw New WebFaultException(Of ErrorData)(New ErrorData("No OnAir control system"), HttpStatusCode.Conflict)
    End If

    ' ReleaseOnAirControl gives no result here, so True is returned whenever this call does not
    ' throw.
    _MyriadLog.OnAirControl.ReleaseOnAirControl(reason:=OnAirControl.ReleaseReasonEnum.Resume)
    ___BRDebug.ExitMethod2(DebugMode.Normal, $"Success")
    Return True
  End Function


#End Region

' SmartInfo
#Region " SmartInfo "

''' <summary>
''' A change and an update both go out through SendSmartInfo, so clients cannot tell them apart.
''' </summary>
Private Sub _SmartInfoEngine_SmartInfoChanged(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoChangedEventArgs) Handles _SmartInfoEngine.SmartInfoChanged
  SendSmartInfo(e.SmartInfo)
End Sub
Private Sub _SmartInfoEngine_SmartInfoUpdated(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoChangedEventArgs) Handles _SmartInfoEngine.SmartInfoUpdated
  SendSmartInfo(e.SmartInfo)
End Sub
Private Sub _SmartInfoEngine_SmartInfoWeatherChanged(sender As SmartInfoEngine, e As SmartInfoEngine.SmartInfoWeatherChangedEventArgs) Handles _SmartInfoEngine.SmartInfoWeatherChanged
  SendSmartInfoWeather(e.SmartInfoWeatherReport)
End Sub
''' <summary>
''' The engine check comes before TrackEvent, so calls that fail with 409 are not counted.
''' </summary>
Public Function SmartInfoGetCurrentItemInfo() As SmartInfoItem Implements IPlayoutSvcNovel.SmartInfoGetCurrentItemInfo
  If _SmartInfoEngine Is Nothing Then
    Throw New WebFaultException(Of ErrorData)(New ErrorData("no smart information engine"), HttpStatusCode.Conflict)
  End If
  MetricsWatcher.TrackEvent("SmartInfoGetCurrentItemInfo")
  Return _SmartInfoEngine.SmartInfo
End Function

''' <summary>
''' Returns the engine's latest report as it stands; nothing new is fetched here.
''' </summary>
Public Function SmartInfoGetCurrentWeather() As WeatherReport Implements IPlayoutSvcBase.SmartInfoGetCurrentWeather
  If _SmartInfoEngine Is Nothing Then
    Throw New WebFaultException(Of ErrorData)(New ErrorData("no smart information engine"), HttpStatusCode.Conflict)
  End If
  MetricsWatcher.TrackEvent("SmartInfoGetCurrentWeather")
  Return _SmartInfoEngine.SmartInfoWeatherReport
End Function

#Region " Send SmartInfo "

''' <summary>
''' Only one item send runs at a time. If the previous task is still running, this update is dropped
''' rather than queued, and False is returned; otherwise a new task is started and True is returned.
''' </summary>
Private Function SendSmartInfo(info As SmartInfoItem) As Boolean
  If _SendSmartInfoTask IsNot Nothing AndAlso Not _SendSmartInfoTask.IsCompleted Then Return False
  _SendSmartInfoTask = Task.Run(Sub() SendSmartInfoInternal(info))
  Return True
End Function
''' <summary>
''' Works on a copy of the subscriber list, so subscribers removed or added during the callbacks do
''' not break the loop. Only channels in the Opened state are called; others are skipped without
''' being marked as faulted.
''' </summary>
Private Sub SendSmartInfoInternal(info As SmartInfoItem)
  If _ServiceSubscribers Is Nothing Then Return
  Dim FaultedSubscribers As New List(Of PlayoutSvcSubscriber)

  'Send a copy of the info to all connected clients
  Dim Subscribers As New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
  For Each Subscriber As PlayoutSvcSubscriber In Subscribers
    With Subscriber
      Try
        If .CallbackIComm.State = CommunicationState.Opened Then
          If ___BRDebug.DebugMode = DebugMode.Maximum Then
            ___BRDebug.Append($"Sending SmartInfo to '{ .Description}'", DebugMode.Normal, DebugIndent.None)
          End If

          ' The callback is synchronous, so a slow client holds up the clients after it until it
          ' returns or times out.
          .Callback.SmartInfoCurrentItemUpdate(info)
          ' Recorded only after the callback returns without throwing.
          .HasCommunicated()
        End If
      Catch exTime As System.TimeoutException
        'We lost the connection to this subscriber
        FaultedSubscribers.Add(Subscriber)
        ' Timeouts are reported with their own message; every other exception falls to the general
        ' catch, and in both cases the subscriber is marked as faulted.
        TriggerHistoryItemEvent(___BRDebug.ReportError("calling back 'SmartInfoCurrentItemUpdate' for a subscriber because it timed-out", exTime, True), MediaEngCoreShared.LoggingLevelEnum.Error)
      Catch ex As Exception
        'We lost the connection to this subscriber
        FaultedSubscribers.Add(Subscriber)
        TriggerHistoryItemEvent(___BRDebug.ReportError("calling back 'SmartInfoCurrentItemUpdate' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Error)
      End Try
    End With
  Next
  ' Removal happens after the loop, so the snapshot is never changed while it is being walked, and
  ' each faulted subscriber is removed in one pass.
  RemoveFaultedSubscribers(FaultedSubscribers)
End Sub
''' <summary>
''' Uses its own task field, so a weather send in progress never blocks an item send, and the
''' reverse also holds.
''' </summary>
Private Function SendSmartInfoWeather(info As WeatherReport) As Boolean
  If _SendSmartInfoWeatherTask IsNot Nothing AndAlso Not _SendSmartInfoWeatherTask.IsCompleted Then Return False
  _SendSmartInfoWeatherTask = Task.Run(Sub() SendSmartInfoWeatherInternal(info))
  Return True
End Function
''' <summary>
''' Mirrors SendSmartInfoInternal, with the same snapshot, Opened-state filter, fault collection and
''' removal, but calls SmartInfoWeatherUpdate with the report instead.
''' </summary>
Private Sub SendSmartInfoWeatherInternal(info As WeatherReport)
  If _ServiceSubscribers Is Nothing Then Return

  Dim FaultedSubscribers As New List(Of PlayoutSvcSubscriber)

  'Send a copy of the info to all connected clients
  Dim Subscribers As New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
  For Each Subscriber As PlayoutSvcSubscriber In Subscribers
    With Subscriber
      Try
        If .CallbackIComm.State = CommunicationState.Opened Then
          If ___BRDebug.DebugMode = DebugMode.Maximum Then
            ___BRDebug.Append($"Sending WeatherReport to '{ .Description}'", DebugMode.Normal, DebugIndent.None)
          End If
          .Callback.SmartInfoWeatherUpdate(info)
          .HasCommunicated()
        End If
      Catch exTime As System.TimeoutException
        'We lost the connection to this subscriber
        FaultedSubscribers.Add(Subscriber)
        TriggerHistoryItemEvent(___BRDebug.ReportError("calling back 'SmartInfoWeatherUpdate' for a subscriber because it timed-out", exTime, True), MediaEngCoreShared.LoggingLevelEnum.Error)
      Catch ex As Exception
        'We lost the connection to this subscriber
        FaultedSubscribers.Add(Subscriber)
        TriggerHistoryItemEvent(___BRDebug.ReportError("calling back 'SmartInfoWeatherUpdate' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Error)
      End Try
    End With
  Next
  RemoveFaultedSubscribers(FaultedSubscribers)
End Sub
#End Region

#End Region


#Region " MyriadMedia "

#Region " Properties "

''' <summary>
''' Start values before any item is recorded: reference 0 and positions of minus one second.
''' </summary>
Private _LastQaeActiveItemReference As Long = 0
Private _LastQaeActiveItemPosition As TimeSpan = TimeSpan.FromSeconds(-1)
Private _LastQaeActiveItemSecondaryPosition As TimeSpan = TimeSpan.FromSeconds(-1)

#End Region


#End Region

End Class

' Exposes read queries on the audio engine (qae) through both service contracts, and pushes engine
' and log events to subscribers. Setting the Qae property also wires the engine's log and
' active-item list into the WithEvents fields, and those fields drive the handlers below. The
' position handlers share the _LastQaeActiveItem* fields so that subscribers get updates only on
' an item change or a large enough jump. State and log changes go out on background tasks, and
' only one such task runs at a time. Each query checks first for an open database, then for the
' engine, and some also check that it is running.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Net.Mime
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.LogReadWrite
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MyriadDatabaseCore5.Utilities
Imports GaldeLio.LicensingCore5
Imports GaldeLio.MyriadMediaEngineCore5.Utilities
Imports GaldeLio.LicensingCore5.LicensingCoreShared
Imports System.ComponentModel
Imports System.ServiceModel.ServiceConstants
Imports GaldeLio.MyriadPlayoutCore5.Utilities
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports DebugMode = GaldeLio.Common5.DebugMode

Partial Public Class PlayoutSvcHost
    Implements INotifyPropertyChanged
    Implements IPlayoutDuplexSvc
    Implements IPlayoutSimpleSvc

#Region "Myriad database"


#End Region

#Region "Qae"
    ''' <summary>
    ''' Duplex-contract query. The database check comes before the engine check, so when both are
    ''' missing the caller sees "no database open". Both failures are HTTP 409 Conflict faults.
    ''' </summary>
    Private Function QaeGetMode() As QaeModeEnum Implements IPlayoutDuplexSvc.QaeGetMode


        Const THIS_METHOD As String = "QaeGetMode"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", THIS_METHOD)

        MetricsWatcher.TrackEvent(THIS_METHOD)

        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
        End If

        If _Qae Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No qae", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
        Else
            Dim lMode = _Qae.QaeState.Mode
            ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: {lMode}", THIS_METHOD)
            Return lMode
        End If

    End Function

    ''' <summary>
    ''' Simple-contract twin of QaeGetMode that returns the enum's name as text. Its debug and
    ''' metrics entries are labelled "QaeGetModeAsString" rather than by the method's own name.
    ''' </summary>
    Private Function QaeGetMode2() As String Implements IPlayoutSimpleSvc.QaeGetMode

        Const THIS_METHOD As String = "QaeGetModeAsString"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", THIS_METHOD)

        MetricsWatcher.TrackEvent(THIS_METHOD)
        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
        End If

        If _Qae Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No qae", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
        End If

        Dim lMode = _Qae.QaeState.Mode.ToString
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"result: {lMode}", THIS_METHOD)
        Return lMode

    End Function

    ''' <summary>Gets/sets the qae to be controlled</summary>
    Public Property Qae As QnxtAudioEngine
        Get
            Return _Qae
        End Get
        Set(value As QnxtAudioEngine)

            ' Assigning the instance already held does nothing and raises no notification. When
            ' _Qae is Nothing, any value is stored and the change is notified, even Nothing again.
            If _Qae Is Nothing OrElse _Qae?.Equals(value) = False Then

                _Qae = value

                If _Qae IsNot Nothing Then
                    ' Assigning these WithEvents fields moves the Handles-based handlers onto the
                    ' new engine's log and item list. Assigning Nothing skips this block, so both
                    ' fields keep their previous values.
                    _MyriadLog = _Qae.FullLog
                    _QaeActiveItems = _Qae.ActiveItems
                End If

                NotifyPropertyChanged(NameOf(Qae))

            End If
        End Set
    End Property

    ''' <summary>
    ''' Throttles position updates for the primary item. An update goes out when the playing item's
    ''' reference differs from the last one sent, or when the new position fails IsTimeNear against
    ''' the last sent position with tolerance 4. A negative stored position always forces a send.
    ''' </summary>
    Private Sub _Qae_CurrentItemPositionChanged(ByVal sender As QaeBaseItem, ByVal e As QnxtAudioEngine.QaeItemPositionUpdate) Handles _Qae.CurrentItemPositionChanged

        If sender?.LogItem Is Nothing Then

            'no active items 
            If _LastQaeActiveItemReference <> 0 Then
                ' Reference 0 and positions of -1 second act as "nothing sent yet". The negative
                ' values make the next update for any item pass the < TimeSpan.Zero test.
                _LastQaeActiveItemReference = 0
                _LastQaeActiveItemPosition = TimeSpan.FromSeconds(-1)
                _LastQaeActiveItemSecondaryPosition = TimeSpan.FromSeconds(-1)
            End If

        Else

            Dim sendUpdate As Boolean = False

            If _LastQaeActiveItemReference <> sender.LogItem.Reference Then
                'the reference doesn't match the reference of the active item
                _LastQaeActiveItemReference = sender.LogItem.Reference
                sendUpdate = True
            Else
                'reference does match so we check if the position has moved enough.
                If _LastQaeActiveItemPosition < TimeSpan.Zero OrElse Not IsTimeNear(e.PlayedTs, _LastQaeActiveItemPosition, 4) Then
                    'send it if proved to be too far away
                    sendUpdate = True
                End If
            End If

            If sendUpdate Then
                _LastQaeActiveItemPosition = e.PlayedTs
                SendQaeCurrentPosToSubscribers(sender, e)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles per-item state changes. Position changes here matter only for items with a
    ''' SecondaryQaeItem, tracked against _LastQaeActiveItemSecondaryPosition. This handler never
    ''' updates _LastQaeActiveItemReference, so it depends on the primary-position handler to set
    ''' it. Until then, every secondary position update is sent.
    ''' </summary>
    Private Sub _QaeActiveItems_QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs) Handles _QaeActiveItems.QaeItemStateChangeEvent

        Dim sendUpdate As Boolean

        Select Case e.ChangeType
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.CurrentPosition

                If TypeOf e Is QaeBaseItem.StateChangePositionEventArgs Then

                    With DirectCast(e, QaeBaseItem.StateChangePositionEventArgs)

                        If sender?.SecondaryQaeItem IsNot Nothing Then


                            sendUpdate = False

                            If _LastQaeActiveItemReference <> sender.LogItem.Reference Then
                                'the reference doesn't match the reference of the active item
                                sendUpdate = True
                            Else
                                'reference does match so we check if the position has moved enough.

                                If _LastQaeActiveItemSecondaryPosition < TimeSpan.Zero OrElse Not IsTimeNear(.PlayedTimeActual, _LastQaeActiveItemSecondaryPosition, 4) Then
                                    'send it if proved to be too far away
                                    sendUpdate = True
                                End If
                            End If

                            If sendUpdate Then
                                _LastQaeActiveItemSecondaryPosition = .PlayedTimeActual
                                ' Repackages the position event args as a QaeItemPositionUpdate,
                                ' so the secondary item goes through the same
                                ' SendQaeCurrentPosToSubscribers path as the primary.
                                Dim positionUpdate = New QnxtAudioEngine.QaeItemPositionUpdate(.PlayedTimeActual, .ReminingTimeToNext, .RemainingTimeActual, .CurrentSection, .PercentPlayedActual, .WarningSeconds)
                                SendQaeCurrentPosToSubscribers(sender.SecondaryQaeItem, positionUpdate)
                            End If

                        End If

                    End With

                End If

            ' Errors and warnings both reach subscribers as Warning. Every branch below shares
            ' _SendQaeEventToSubscribersTask. If a previous send is still running, the new event
            ' is dropped, not queued.
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Error, QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Warning 'report errors and warnings immediately
                If _SendQaeEventToSubscribersTask Is Nothing OrElse _SendQaeEventToSubscribersTask.IsCompleted Then _SendQaeEventToSubscribersTask = Task.Run(Sub() SendQaeEventToSubscribers(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Warning))
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Stop
                If _SendQaeEventToSubscribersTask Is Nothing OrElse _SendQaeEventToSubscribersTask.IsCompleted Then _SendQaeEventToSubscribersTask = Task.Run(Sub() SendQaeEventToSubscribers(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Stop))
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Pause
                If _SendQaeEventToSubscribersTask Is Nothing OrElse _SendQaeEventToSubscribersTask.IsCompleted Then _SendQaeEventToSubscribersTask = Task.Run(Sub() SendQaeEventToSubscribers(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Pause))
            Case QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Play
                If _SendQaeEventToSubscribersTask Is Nothing OrElse _SendQaeEventToSubscribersTask.IsCompleted Then _SendQaeEventToSubscribersTask = Task.Run(Sub() SendQaeEventToSubscribers(QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum.Play))
        End Select

    End Sub

    ''' <summary>
    ''' Any change to the active list resends the whole item set, as does a log-item update on an
    ''' active item.
    ''' </summary>
    Private Sub _QaeActiveItems_ListChanged(sender As QaeItems, e As Specialized.NotifyCollectionChangedEventArgs) Handles _QaeActiveItems.ListChanged
        SendQaeItemsToSubscribers()
    End Sub

    Private Sub _Qae_ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemLogItemUpdatedEvent
        SendQaeItemsToSubscribers()
    End Sub

    ''' <summary>
    ''' Needs an open database, a created engine and a running engine, each failing with 409
    ''' Conflict. It returns the first active item, or Nothing when the list is empty.
    ''' </summary>
    Public Function QaeGetCurrentItem() As QaeBaseItem Implements IPlayoutSimpleSvc.QaeGetCurrentItem

        Const THIS_METHOD As String = "QaeGetCurrentItem"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", THIS_METHOD)
        MetricsWatcher.TrackEvent(THIS_METHOD)
        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
        End If

        If _Qae Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No qae", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
        End If

        If _Qae.QaeState.IsRunning = False Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Qae not running", THIS_METHOD)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not running"), HttpStatusCode.Conflict)
        End If

        Dim currentQaeItem = _Qae.ActiveItems.QaeItems.FirstOrDefault

        '2019/06/12  marking serialisation here as something has (again) broken and it's awkward to test
        Dim dataStream As New System.IO.MemoryStream
        ' The serialisation is only a check: the stream is discarded. A failure is reported, but
        ' the item is still returned. The serialiser is built for QaeMediaItem, so an item of
        ' another runtime type can fail here.
        Dim serialiser As New DataContractSerializer(GetType(QaeMediaItem))
        Try
            serialiser.WriteObject(dataStream, currentQaeItem)
        Catch ex As Exception
            ___BRDebug.ReportError("preparing the qae item for sending", ex, False)
        End Try

        ' Reports whether an item was found, i.e. whether the active list had at least one entry.
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"found an item: {(currentQaeItem IsNot Nothing).ToString()}", THIS_METHOD)

        Return currentQaeItem

    End Function

    ''' <summary>Gets the items qae is currently playing or is about to play</summary>
    Public Function QaeGetCurrentItems() As QaeItems Implements IPlayoutSimpleSvc.QaeGetCurrentItems

        Const THIS_METHOD As String = "QaeGetCurrentItems"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", THIS_METHOD)

        MetricsWatcher.TrackEvent(THIS_METHOD)

        If _MyriadDatabase Is Nothing Then
            Dim err As New ErrorData("no database open")
            ___BRDebug.ExitMethod2(DebugMode.Normal, err.Reason, THIS_METHOD)
            ' The fault type depends on the host. Under a WebServiceHost the caller gets an HTTP
            ' 409 WebFaultException; otherwise a FaultException carries the same reason text.
            If TypeOf OperationContext.Current.Host Is WebServiceHost Then Throw New WebFaultException(Of ErrorData)(err, HttpStatusCode.Conflict) Else Throw New FaultException(Of ErrorData)(err, New FaultReason(err.Reason))
        End If

        If _Qae Is Nothing Then
            Dim err As New ErrorData("Qae not created")
            ___BRDebug.ExitMethod2(DebugMode.Normal, err.Reason, THIS_METHOD)
            If TypeOf OperationContext.Current.Host Is WebServiceHost Then Throw New WebFaultException(Of ErrorData)(err, HttpStatusCode.Conflict) Else Throw New FaultException(Of ErrorData)(err, New FaultReason(err.Reason))
        End If

        If _Qae.QaeState.IsRunning = False Then
            Dim err As New ErrorData("Qae not running")
            ___BRDebug.ExitMethod2(DebugMode.Normal, err.Reason, THIS_METHOD)
            ' Unlike the checks above, a non-web caller gets Nothing instead of a fault when the
            ' engine is not running.
            If TypeOf OperationContext.Current.Host Is WebServiceHost Then Throw New WebFaultException(Of ErrorData)(err, HttpStatusCode.Conflict) Else Return Nothing
        End If

        ' Returns a new QaeItems built from the active list rather than the engine's own
        ' collection object. The debug line after it always reports True, since result was just
        ' constructed.
        Dim result As QaeItems = New QaeItems(_Qae.ActiveItems.QaeItems)
        ___BRDebug.ExitMethod2(DebugMode.Normal, $"found an item: {(result IsNot Nothing).ToString()}", THIS_METHOD)
        Return result

    End Function

#End Region

#Region "myriadLog"

    'when the log changes
    ''' <summary>
    ''' Only one send runs at a time: a change that arrives while the previous send task is still
    ''' running is dropped, not queued.
    ''' </summary>
    Private Sub _MyriadLog_ItemChangedEvent(sender As ILog, reference As Integer, changeType As ILog.ItemChangeTypeEnum, newValue As Object) Handles _MyriadLog.ItemChangedEvent

        'send it to the subscribers
        If _SendQaeItemsToSubscribersTask Is Nothing OrElse _SendQaeItemsToSubscribersTask.IsCompleted Then _SendQaeItemsToSubscribersTask = Task.Run(Sub() SendLogItemChangedToSubscribersInternal(reference, changeType, newValue))
    End Sub

    ''' <summary>
    ''' Runs on the background task started by _MyriadLog_ItemChangedEvent. It sends the change to
    ''' each subscriber that asked for qae events, with newValue passed as JSON text. The subscriber
    ''' list is copied with ToList, so faulted entries can be removed from _ServiceSubscribers after
    ''' the loop without disturbing the enumeration.
    ''' </summary>
    Private Sub SendLogItemChangedToSubscribersInternal(reference As Integer, changeType As ILog.ItemChangeTypeEnum, newValue As Object)

        If _ServiceSubscribers IsNot Nothing Then

            Dim faultedSubscribers As New List(Of PlayoutSvcSubscriber)
            Dim subscribers As List(Of PlayoutSvcSubscriber) = _ServiceSubscribers.Where(Function(s) s.QaeEventsRequested).ToList

            For Each subscriber As PlayoutSvcSubscriber In subscribers
                With subscriber
                    Try
                        ' Subscribers whose callback channel is not Opened are skipped silently.
                        ' They are neither called nor added to the faulted list.
                        If .CallbackIComm.State = CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending LogItemChanged to '{ .Description}'", DebugMode.Normal, DebugIndent.None)
                            .Callback.LogItemChanged(reference, changeType, JsonConvert.SerializeObject(newValue))
                            ' Marks the subscriber as recently active after a successful callback.
                            .HasCommunicated()
                        End If
                    Catch ex As TimeoutException
                        faultedSubscribers.Add(subscriber)
                        Dim errorMessage As String = ___BRDebug.ReportError("calling back 'LogItemChanged' for a subscriber because it timed-out", ex, True)
                        TriggerHistoryItemEvent(errorMessage, MediaEngCoreShared.LoggingLevelEnum.Error)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        Dim errorMessage As String = ___BRDebug.ReportError("calling back 'LogItemChanged' for a subscriber ", ex, True)
                        TriggerHistoryItemEvent(errorMessage, MediaEngCoreShared.LoggingLevelEnum.Error)
                    End Try
                End With
            Next

            ' Removal happens after all subscribers have been tried, so one failing callback does
            ' not stop delivery to the rest.
            RemoveFaultedSubscribers(faultedSubscribers)

        End If

    End Sub

#End Region
#Region "QaeUpdates"

#End Region

#Region "Database"


#End Region

End Class

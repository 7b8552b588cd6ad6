' Forwards playout-engine state to remote clients over duplex callback channels and answers simple
' station, user and database queries. Engine events feed three broadcasts (mode change, item list,
' current position), which reach only subscribers that opted in through RequestStartQaeEvents;
' station open and close notices reach every subscriber. Each broadcast loop shares one pattern:
' it calls only subscribers whose channel is Opened, collects any that throw, and hands them to
' RemoveFaultedSubscribers once the loop ends. Mode-change sends are queued behind each other,
' while position sends are dropped when one is already running.
Imports System.ComponentModel
Imports System.ServiceModel
Imports GaldeLio.SmoothStream5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5

Partial Public Class PlayoutSvcHost
    Implements INotifyPropertyChanged, GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc, GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSimpleSvc


    ''' <summary>
    ''' Handles the engine's mode change by building a QaeCallbackParams snapshot, caching it in
    ''' _QaeCurrentItemParams and broadcasting it off the event thread.
    ''' </summary>
    Private Sub _Qae_ModeChangedEvent(sender As MyriadPlayoutCore5.QnxtAudioEngine, e As MyriadPlayoutCore5.QnxtAudioEngine.ModeChangedEventArgs) Handles _Qae.ModeChangedEvent
        ' Only one mode-change send runs at a time; a change raised while the previous send is
        ' still running is queued to run after it.
        Dim previousTask As Task = _SendQaeEventToSubscribersTask
        Dim sendChange As Action =
                Sub()
                    ' The item and state are read when the task runs, not when the event fired, so
                    ' a queued send reports the engine as it is at send time.
                    Dim currentItem As MyriadPlayoutCore5.QaeBaseItem = sender.CurrentItem
                    Dim params As New MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback.QaeCallbackParams()

                    If currentItem Is Nothing Then
                        ' The marker reference stands in for an item when the engine has nothing
                        ' loaded; QaeIndex then keeps its default value.
                        params.ItemReference = "NoItemsLoaded"
                    Else
                        params.QaeIndex = currentItem.GetIndex(sender)
                        params.ItemReference = currentItem.LogItem.Reference
                    End If
                    ' The engine state is sent as its integer value, so clients must map the
                    ' number back to a state themselves.
                    params.QaeMode = CInt(sender.GetState())
                    params.QaePosition = GetCurrentQaePosition()

                    '''' Record the last item we found so we don't need to parse the entire playlist
                    _QaeCurrentItemParams = params

                    ' The cache is updated before the broadcast, so a failing subscriber cannot
                    ' stop the cached value from being refreshed.
                    SendEventCallbackToSubscribersInternal(params)

                End Sub

        ' With no task yet, or with the last one finished, a new task starts at once. Otherwise
        ' the send is chained onto the last task, so two quick mode changes reach subscribers in
        ' the order they were raised.
        If previousTask Is Nothing OrElse previousTask.IsCompleted Then
            _SendQaeEventToSubscribersTask = Task.Run(sendChange)
        Else
            ' The continuation ignores t, so it runs even if the earlier send threw, and one
            ' failed send does not block later ones.
            _SendQaeEventToSubscribersTask = previousTask.ContinueWith(Sub(t) sendChange())
        End If

    End Sub

#Region "Subscriptions/Callbacks"

    ''' <summary>
    ''' Marks the calling client as wanting the engine callbacks. The caller is identified by the
    ''' callback channel of the current WCF operation, then matched to a registered subscriber.
    ''' </summary>
    Private Function RequestStartQaeEvents() As MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum Implements GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.RequestStartQaeEvents

        Try
            '''' Get a reference to our caller's callback service
            Dim callback = OperationContext.Current.GetCallbackChannel(Of MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback)()
            ' A Nothing channel means the call did not come through a duplex contract, so there is
            ' nothing to call back.
            If callback Is Nothing Then
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.NotADuplexCallSvc
            End If

            '''' Get the subscriber
            Dim subscriber = GetSubscriberByCallback(callback)
            ' The request is logged before the lookup result is checked, so calls from
            ' unregistered clients are logged as 'unknown'.
            TriggerHistoryItemEvent($"Subscriber '{If(subscriber Is Nothing, "unknown", subscriber.Description)}' requesting Start QAECallbacks", MediaEngCoreShared.LoggingLevelEnum.Normal)
            If subscriber Is Nothing Then
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.SubscriberNotFound
            Else
                subscriber.QaeEventsRequested = True
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.Success
            End If
        Catch ex As Exception
            ' Any exception becomes a Fault code rather than a service fault. This includes
            ' OperationContext.Current being Nothing when called outside a WCF operation.
            Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.Fault
        End Try

    End Function

    ''' <summary>
    ''' Mirror of RequestStartQaeEvents. Clearing the flag removes the client from the three engine
    ''' broadcasts below, but it still gets station open and close notices, which ignore the flag.
    ''' </summary>
    Public Function RequestStopQaeEvents() As MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum Implements GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.RequestStopQaeEvents

        Try
            '''' Get a reference to our caller's callback service
            Dim callback = OperationContext.Current.GetCallbackChannel(Of MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback)()
            If callback Is Nothing Then
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.NotADuplexCallSvc
            End If

            '''' Get the subscriber
            Dim subscriber = GetSubscriberByCallback(callback)
            TriggerHistoryItemEvent($"Subscriber '{If(subscriber Is Nothing, "unknown", subscriber.Description)}' requesting Stop QAECallbacks", MediaEngCoreShared.LoggingLevelEnum.Normal)
            If subscriber Is Nothing Then
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.SubscriberNotFound
            Else
                subscriber.QaeEventsRequested = False
                Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.Success
            End If
        Catch ex As Exception
            Return MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.Fault
        End Try

    End Function

    ''' <summary>
    ''' Pushes the full engine item list to opted-in subscribers; a Nothing list sends nothing.
    ''' </summary>
    Private Sub SendQaeItemsToSubscribersInternal(items As MyriadPlayoutCore5.QaeItems)

        If items IsNot Nothing AndAlso _ServiceSubscribers IsNot Nothing Then
            Dim faultedSubscribers = New List(Of PlayoutSvcSubscriber)

            ' ToList takes a snapshot, so subscribers added or removed during the loop do not
            ' disturb the enumeration.
            Dim subscribersInQaeEventMode = _ServiceSubscribers.Where(Function(s) s.QaeEventsRequested).ToList
            For Each subscriber As PlayoutSvcSubscriber In subscribersInQaeEventMode
                '''' Don't wait for each proxy session in the list
                With subscriber
                    Try
                        ' Channels that are not Opened are skipped silently and are not treated as
                        ' faulted, so they stay registered.
                        If .CallbackIComm.State = ServiceModel.CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then
                                ___BRDebug.Append($"Sending QaeItemsUpdate to '{.Description}'", DebugMode.Normal, DebugIndent.None)
                            End If
                            .Callback.QaeItemsUpdate(items)
                            .HasCommunicated()
                        End If
                    Catch ex As System.TimeoutException
                        ' A timeout is handled like any other failure; the separate catch only
                        ' changes the logged message.
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeItemsUpdate' for a subscriber because it timed-out", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeItemsUpdate' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    End Try
                End With

            Next subscriber

            ' Removal waits until every subscriber has been tried, so one bad client does not stop
            ' the others from getting the update.
            RemoveFaultedSubscribers(faultedSubscribers)

        End If
    End Sub

    ''' <summary>
    ''' Starts a background position broadcast unless the previous one is still running. If it is,
    ''' returns False and the update is dropped, not queued. For example, if a slow subscriber
    ''' stalls the send for one update, the updates that arrive meanwhile are discarded. This
    ''' differs from mode changes, which are queued so none are lost.
    ''' </summary>
    Private Function SendQaeCurrentPosToSubscribers(qaeItem As MyriadPlayoutCore5.QaeBaseItem, e As MyriadPlayoutCore5.QnxtAudioEngine.QaeItemPositionUpdate) As Boolean
        If _SendQaeCurrentItemPositionToSubscribersTask IsNot Nothing AndAlso Not _SendQaeCurrentItemPositionToSubscribersTask.IsCompleted Then
            Return False
        End If
        _SendQaeCurrentItemPositionToSubscribersTask = Task.Run(Sub() SendQaeCurrentPosToSubscribersInternal(qaeItem, e))
        Return True
    End Function

    ''' <summary>
    ''' Sends the item reference and position data to opted-in subscribers; a Nothing item sends
    ''' nothing.
    ''' </summary>
    Private Sub SendQaeCurrentPosToSubscribersInternal(qaeItem As MyriadPlayoutCore5.QaeBaseItem, e As MyriadPlayoutCore5.QnxtAudioEngine.QaeItemPositionUpdate)

        If qaeItem IsNot Nothing AndAlso _ServiceSubscribers IsNot Nothing Then
            Dim faultedSubscribers = New List(Of PlayoutSvcSubscriber)

            '' I'm not sure that we should only communicate with subscribers who have requested QAE events
            '' It's possible a Client (NextUi) may decide to rely only on the CurrentItem/ItemPos callbacks, but
            '' want a different event model
            Dim subscribersInQaeEventMode = _ServiceSubscribers.Where(Function(s) s.QaeEventsRequested).ToList

            For Each subscriber As PlayoutSvcSubscriber In subscribersInQaeEventMode

                '''' Don't wait for each proxy session in the list
                With subscriber
                    Try
                        If .CallbackIComm.State = ServiceModel.CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then
                                ___BRDebug.Append($"Sending CurrentPos to '{.Description}'", DebugMode.Normal, DebugIndent.None)
                            End If
                            ' Only the log item reference identifies the item here, so clients
                            ' must match it against the item list they already hold.
                            .Callback.QaeItemPositionUpdate(qaeItem.LogItem.Reference, e)
                            .HasCommunicated()
                        End If
                    Catch ex As System.TimeoutException
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeItemPositionUpdate' for a subscriber because it timed-out", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeItemPositionUpdate' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    End Try
                End With

            Next subscriber

            RemoveFaultedSubscribers(faultedSubscribers)

        End If
    End Sub

    ''' <summary>
    ''' Broadcast step for _Qae_ModeChangedEvent. Unlike the other senders it has no argument check,
    ''' so a params object is always sent while subscribers exist.
    ''' </summary>
    Private Sub SendEventCallbackToSubscribersInternal(params As MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSvcCallback.QaeCallbackParams)

        If _ServiceSubscribers IsNot Nothing Then
            Dim faultedSubscribers = New List(Of PlayoutSvcSubscriber)

            '' I'm not sure that we should only communicate with subscribers who have requested QAE events
            '' It's possible a Client (NextUi) may decide to rely only on the CurrentItem/ItemPos callbacks, but
            '' want a different event model
            Dim subscribersInQaeEventMode = _ServiceSubscribers.Where(Function(s) s.QaeEventsRequested).ToList
            For Each subscriber As PlayoutSvcSubscriber In subscribersInQaeEventMode
                '''' Don't wait for each proxy session in the list
                With subscriber
                    Try
                        If .CallbackIComm.State = ServiceModel.CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then
                                ___BRDebug.Append($"Sending QaeCallback to '{.Description}'", DebugMode.Normal, DebugIndent.None)
                            End If
                            .Callback.QaeEventCallback(params)
                            .HasCommunicated()
                        End If
                    Catch ex As System.TimeoutException
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeCallback' for a subscriber because it timed-out", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'QaeCallback' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    End Try
                End With
            Next subscriber

            RemoveFaultedSubscribers(faultedSubscribers)

        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns Nothing when My.Application is Nothing, through the null-conditional operator.
    ''' </summary>
    Public Function CurrentUserGetInfo() As MyriadDatabaseCore5.MyriadUser Implements MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSimpleSvc.CurrentUserGetInfo

        MetricsWatcher.TrackEvent("CurrentUserGetInfo")

        Return My.Application?.CurrentUser

    End Function

    Public Function StationGetInformation() As MyriadDatabaseCore5.StationInfo Implements MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSimpleSvc.StationGetInformation

        MetricsWatcher.TrackEvent("StationGetInformation")

        Dim station As ActiveStationInfo = Nothing
        ' TryGetValue uses the host's StationId member. If My.Application is Nothing, the
        ' condition is Nothing and If treats it as False, so the result is Nothing; the same
        ' happens when the station is not active.
        Return If(My.Application?.ActiveStations.TryGetValue(StationId, station), station.StationInfo, Nothing)

    End Function

    ''' <summary>
    ''' Tells every subscriber, opted in or not, that the given station closed. The stationId
    ''' parameter shadows the StationId member used by StationGetInformation.
    ''' </summary>
    Public Sub SendStationClosed(stationId As Integer)

        If _ServiceSubscribers IsNot Nothing Then
            Dim faultedSubscribers = New List(Of PlayoutSvcSubscriber)

            ' The loop runs over a copy of the subscriber list, so RemoveFaultedSubscribers and
            ' concurrent registration cannot change what is being enumerated.
            Dim _svcSubscribers = New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
            For Each subscriber As PlayoutSvcSubscriber In _svcSubscribers
                '''' Don't wait for each proxy session in the list
                With subscriber
                    Try
                        If .CallbackIComm.State = ServiceModel.CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then
                                ___BRDebug.Append($"Sending StationClosed to '{.Description}'", DebugMode.Normal, DebugIndent.None)
                            End If
                            ' The callback is made synchronously, so a slow client holds up the
                            ' notices to the clients after it until it returns or times out.
                            .Callback.StationClosedCallback(stationId)
                            .HasCommunicated()
                        End If
                    Catch ex As System.TimeoutException
                        ' Faulted clients are collected rather than removed at once, because the
                        ' removal applies to the shared list, not the copy being looped over.
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'StationClosed' for a subscriber because it timed-out", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'StationClosed' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    End Try
                End With
            Next subscriber

            RemoveFaultedSubscribers(faultedSubscribers)

        End If

    End Sub

    ''' <summary>
    ''' Tells every subscriber, opted in or not, that a station opened, passing the full
    ''' StationInfo. It uses the same copy-then-remove pattern as SendStationClosed.
    ''' </summary>
    Public Sub SendStationOpened(stationInfo As MyriadDatabaseCore5.StationInfo)

        If _ServiceSubscribers IsNot Nothing Then
            Dim faultedSubscribers = New List(Of PlayoutSvcSubscriber)

            Dim _svcSubscribers = New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
            For Each subscriber As PlayoutSvcSubscriber In _svcSubscribers
                '''' Don't wait for each proxy session in the list
                With subscriber
                    Try
                        If .CallbackIComm.State = ServiceModel.CommunicationState.Opened Then
                            If ___BRDebug.DebugMode = DebugMode.Maximum Then
                                ___BRDebug.Append($"Sending StationClosed to '{.Description}'", DebugMode.Normal, DebugIndent.None)
                            End If
                            ' Same blocking behaviour as the close notice: each client is called
                            ' in turn, and failures are deferred to RemoveFaultedSubscribers.
                            .Callback.StationOpenedCallback(stationInfo)
                            .HasCommunicated()
                        End If
                    Catch ex As System.TimeoutException
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'StationClosed' for a subscriber because it timed-out", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    Catch ex As Exception
                        faultedSubscribers.Add(subscriber)
                        TriggerHistoryItemEvent(___BRDebug.ReportError($"calling back 'StationClosed' for a subscriber ", ex, True), MediaEngCoreShared.LoggingLevelEnum.Normal)
                    End Try
                End With
            Next subscriber

            RemoveFaultedSubscribers(faultedSubscribers)

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing if either the application or its database object is Nothing, through the
    ''' chained null-conditional operators.
    ''' </summary>
    Public Function DatabaseGetInformation() As Common5.DatabaseDescription Implements MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSimpleSvc.DatabaseGetInformation

        MetricsWatcher.TrackEvent("DatabaseGetInformation")

        Return My.Application?.MyriadDatabase?.DatabaseDescription

    End Function

#End Region

End Class

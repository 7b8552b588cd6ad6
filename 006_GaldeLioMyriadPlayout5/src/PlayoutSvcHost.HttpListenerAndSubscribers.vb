Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Threading
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5
Imports DebugMode = GaldeLio.Common5.DebugMode

Partial Public Class PlayoutSvcHost

  '-------------------------------------------------------------------------------------------------------------------------------------
  'LISTENER CODE
  '-------------------------------------------------------------------------------------------------------------------------------------

  Private Function StartupHTTPListener(ByVal silentMode As Boolean) As Boolean
    '--------------------------------------------------------------
    EnterMethod()
    ' Declared outside the Try so the error message can show however much of the address was built
    ' before the failure.
    Dim baseAddr As String = ""

    With _PlayoutSettings.Connections
      'Listen only on this one network card and expose the port defined in Myriad Playout for HTTP
      Dim baseAddrs(0) As Uri
      ' Only this port is used; the host name comes from Dns, so the service listens under the
      ' machine's name rather than a fixed address.
      Dim p As Integer = .ServiceHostHttpPort
      Try
        'http://localhost:9700/MyriadPlayoutServiceHttpControl/0
        baseAddr = String.Format("http://{0}:{1}{2}", Dns.GetHostName(), p.ToInvariantString(), .ServiceBasePath)
        If MultiStationId >= 0 Then
          baseAddr = baseAddr & "/" & MultiStationId.ToInvariantString()
        End If
        ' A malformed address throws here and is caught below, which returns False before any host
        ' is created.
        baseAddrs(0) = New Uri(baseAddr)
      Catch ex As Exception
        ReportError(String.Format("creating the base address for the Myriad Playout Service (HTTP) to listen on ('{0}')", baseAddr), ex, silentMode)
        ExitMethod("failed to create HTTP address")
        Return False
      End Try

      Try
        ' The host is given this object itself, so every HTTP request runs against this same
        ' PlayoutSvcHost and its shared state.
        _WebServiceHost = New WebServiceHost(Me, baseAddrs)
        _WebServiceHost.CloseTimeout = .ServerMessageTimeout
      Catch ex As Exception
        ReportError(String.Format("creating the Service Host for the Myriad Playout Service (HTTP) on address '{0}'", baseAddrs(0).ToString()), ex, silentMode)
        ExitMethod("failed to create the HTTP service host")
        Return False
      End Try

      Try
        With _WebServiceHost
          ' An existing metadata behaviour is reused rather than added again, because the
          ' behaviours collection is keyed by type and rejects a second one of the same type.
          Dim b As ServiceMetadataBehavior = DirectCast(.Description.Behaviors.Find(Of ServiceMetadataBehavior)(), ServiceMetadataBehavior)
          If b Is Nothing Then
            b = New ServiceMetadataBehavior With {.HttpGetEnabled = True}
            WhereWcfHasIt(Sub() b.MetadataExporter.PolicyVersion = PolicyVersion.Policy15)
            .Description.Behaviors.Add(b)
          Else
            b.HttpGetEnabled = True
            WhereWcfHasIt(Sub() b.MetadataExporter.PolicyVersion = PolicyVersion.Policy15)
          End If

          'Add support for the enable debug mode
          Dim b1 As ServiceDebugBehavior = DirectCast(.Description.Behaviors.Find(Of ServiceDebugBehavior)(), ServiceDebugBehavior)
          If b1 Is Nothing Then
            ' Exception details are sent to HTTP callers inside faults.
            Dim b2 As New ServiceDebugBehavior With {.IncludeExceptionDetailInFaults = True}
            .Description.Behaviors.Add(b2)
          Else
            b1.IncludeExceptionDetailInFaults = True
          End If

          ' The binding has no security mode, so requests travel as plain HTTP; both timeouts use
          ' the same server message timeout as the host's close timeout.
          Dim binding As New WebHttpBinding(WebHttpSecurityMode.None) With {.SendTimeout = _PlayoutSettings.Connections.ServerMessageTimeout, .CloseTimeout = _PlayoutSettings.Connections.ServerMessageTimeout}
          ' The empty relative address puts the endpoint at the base address itself; only
          ' IPlayoutSimpleSvc is exposed over HTTP.
          Dim se As ServiceEndpoint = .AddServiceEndpoint(GetType(IPlayoutSimpleSvc), binding, "")
          Dim b3 As New WebHttpBehavior()
          b3.HelpEnabled = True
          ' With automatic selection, the response format follows the request; JSON is the default
          ' when nothing in the request chooses one.
          b3.AutomaticFormatSelectionEnabled = True
          b3.DefaultOutgoingRequestFormat = WebMessageFormat.Json
          b3.DefaultOutgoingResponseFormat = WebMessageFormat.Json
          se.Behaviors.Add(b3)

          ' Opening is where the port and URL are actually reserved, so most failures appear here
          ' rather than in the steps above.
          .Open()
          TriggerHistoryItemEvent(String.Format("Listening on HTTP Port {0}", p.ToInvariantString()), LoggingLevelEnum.Minor)
        End With
      Catch vEx As CommunicationException
        ' An HttpListenerException inside the fault is logged silently, and the user is offered
        ' help instead (unless in silent mode); other communication faults are reported in the
        ' usual way.
        If vEx.InnerException IsNot Nothing AndAlso (TypeOf vEx.InnerException Is HttpListenerException) Then
          ReportError("opening the Service Host for the Myriad Playout Service Host (HTTP) (HTTP Listener Exception, usually NETSH issue)", vEx, True)
          'Present helpful dialog to the user as this is a very common problem...
          If Not silentMode AndAlso MessageBox.Show("Myriad could not open the 'Service Host' to allow for HTTP Control." & ControlChars.Lf & ControlChars.Lf & "Would you like to see more information about how to fix this issue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            GaldeLio.MyriadPlayoutCore5.PlayoutCoreShared.DisplayHttpServiceInformation(p)
          End If
        Else
          TriggerHistoryItemEvent(String.Format("Failed to listen (HTTP) due to a communication problem '{0}'", vEx.Message), LoggingLevelEnum.Minor)
          ReportError("opening the Service Host for the Myriad Playout Service Host (HTTP) (communications problem)", vEx, silentMode)
        End If
        ' Every failure path calls ExitMethod before returning False, so each EnterMethod stays
        ' paired with an exit.
        ExitMethod("failed to open the Service Host (HTTP) (Comms exception)")
        Return False
      Catch ex As Exception
        TriggerHistoryItemEvent(String.Format("Failed to listen (HTTP) due to a problem '{0}'", ex.Message), LoggingLevelEnum.Minor)
        ReportError("opening the Service Host for the Myriad Playout Service (HTTP) Host", ex, silentMode)
        ExitMethod("failed to open the Service Host (HTTP) (General Exception)")
        Return False
      End Try
    End With

    ExitMethod("Success")
    Return True
  End Function

  ''' <summary>
  ''' shutdown both the legacy TCPChannel and new WCF Client-Server listensing technology
  ''' </summary>
  Public Sub ShutdownListeners()
    '-------------------------------------------------------------------------------------------------------------------------------------------------
    EnterMethod()
    ' While this is True, SubscribeToServiceEvents refuses new subscriptions; it is cleared again
    ' at the very end.
    _ShutDownInProgress = True

    '2023.06.12 MM-1068
    TriggerHistoryItemEvent("Shutting down", LoggingLevelEnum.Minor) 'Name already propagated by call in Startup Class
    ' The timer is stopped before subscribers are told anything, so it cannot act on the list
    ' while it is being torn down.
    If _CheckTimer IsNot Nothing Then
      _CheckTimer.Stop()
      _CheckTimer = Nothing
    End If
    '------------------------------------------------------------------------------------
    'Shutdown the Xml over TCP connection
    If _ServiceHost IsNot Nothing AndAlso _ServiceSubscribers IsNot Nothing Then
      'Timeout issue...
      Dim failedSubscribers As New List(Of PlayoutSvcSubscriber)
      ' The loop works on a copy because subscribers may be removed from the live collection while
      ' the callbacks run.
      Dim subscribersCopy As New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
      For Each s In subscribersCopy
        With s
          Try
            'Infinity +11 : Guard code since a Fault can cause a .Close failure below
            If .CallbackIComm.State = CommunicationState.Opened Then
              TriggerHistoryItemEvent(String.Format("Informing subscriber the Playout Service is shutting down '{0}'", .Description), LoggingLevelEnum.Minor)
              ' Only subscribers with an opened callback channel are told; any that time out or
              ' throw are collected and dropped afterwards.
              .Callback.ServerTerminating()
              .HasCommunicated()
            End If
          Catch vEx As TimeoutException
            'Remove this failed subscriber...
            failedSubscribers.Add(s)
            ReportError("calling back the ServerTerminating for a Playout Service remote subscriber because it timed-out", vEx)
          Catch ex As Exception
            'Remove this failed subscriber...
            failedSubscribers.Add(s)
            ReportError("calling back the ServerTerminating for a Playout Service remote subscriber ", ex)
          End Try
        End With
      Next
      ' Failed subscribers are removed before the host is aborted, so the loop below handles only
      ' those still reachable.
      RemoveFaultedSubscribers(failedSubscribers)

      'Infinity +75: Threads need to sleep so that they can manage the fact that WCF is communicating with the remote channel
      Thread.Sleep(500)
      ' This second check is needed because the enclosing condition also requires the subscriber
      ' list, which RemoveFaultedSubscribers may have touched.
      If _ServiceHost IsNot Nothing Then
#Disable Warning IDE0059 ' Unnecessary assignment of a value
        Dim progress As String = "Aborting/Closing the service host"
#Enable Warning IDE0059 ' Unnecessary assignment of a value
        Try
          Append(progress, DebugMode.Normal, DebugIndent.None)
          ' Abort moves a communication object straight to Closed, so the Close that follows runs
          ' only if Abort left it in some other state.
          _ServiceHost.Abort()
          ' This reads as (State = Closed) = False, i.e. "not closed"; it is not a comparison with
          ' the result of a chained equality.
          If _ServiceHost.State = CommunicationState.Closed = False Then
            _ServiceHost.Close()
          End If
        Catch ex As Exception
          ReportError("aborting/closing the service host", ex)
        End Try
        _ServiceHost = Nothing
      End If

      ' Index 0 is taken on each pass, and the Remove below sits outside the Try, so the loop
      ' still ends when closing a subscriber throws.
      While _ServiceSubscribers.Count <> 0
        Dim s As PlayoutSvcSubscriber = _ServiceSubscribers(0)
        Try
          TriggerHistoryItemEvent(String.Format("Removing subscriber due to Playout Service shutting down '{0}'", s.Description), LoggingLevelEnum.Minor)
          ' The handler is detached before Close so that closing does not raise
          ' ServiceSubscriberClosedEventHandler and try to remove the same subscriber again.
          RemoveHandler s.CallbackClosedEvent, AddressOf ServiceSubscriberClosedEventHandler
          Dim progress As String = "Removing Subscriber"
          Append(progress, DebugMode.Normal, DebugIndent.None)
          With s.CallbackIComm
            ' A faulted channel cannot be closed cleanly, so it is aborted first.
            If .State = CommunicationState.Faulted = True Then .Abort()
            If .State = CommunicationState.Closed = False Then .Close()
          End With
        Catch ex As Exception
          ReportError("removing a Subscriber", ex, True)
        End Try

        _ServiceSubscribers.Remove(s)
      End While
    End If

    'Shutdown the HTTP Web Service Host
    If _WebServiceHost IsNot Nothing Then
      Try
#Disable Warning IDE0059 ' Unnecessary assignment of a value
        Dim progress As String = "Aborting/Closing the HTTP service host"
#Enable Warning IDE0059 ' Unnecessary assignment of a value
        Append(progress, DebugMode.Normal, DebugIndent.None)
        ' Same abort-then-close order as the service host above, for the same reason.
        _WebServiceHost.Abort()
        If _WebServiceHost.State = CommunicationState.Closed = False Then
          _WebServiceHost.Close()
        End If
      Catch ex As Exception
        ReportError("aborting/closing the HTTP service host", ex)
      End Try

      ' The field is cleared so a later StartupHTTPListener creates a new host instead of reusing
      ' this aborted one.
      _WebServiceHost = Nothing
    End If
    TriggerHistoryItemEvent("Shutdown.", LoggingLevelEnum.Minor)
    ' Cleared at the end so subscriptions are accepted again after a later start.
    _ShutDownInProgress = False
    ExitMethod()
  End Sub

#Disable Warning CA2214 ' Do not call overridable methods in constructors
#Enable Warning CA2214 ' Do not call overridable methods in constructors
  Public Property ServiceSubscribers As System.Collections.ObjectModel.ObservableCollection(Of PlayoutSvcSubscriber)
    Get
      Return _ServiceSubscribers
    End Get
    Private Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of PlayoutSvcSubscriber))
      ' ObservableCollection compares by reference, so the change notification fires only when a
      ' different collection instance is assigned.
      If (_ServiceSubscribers Is Nothing) OrElse (Not _ServiceSubscribers.Equals(value)) Then
        _ServiceSubscribers = value
        NotifyPropertyChanged("ServiceSubscribers")
      End If
    End Set
  End Property

  Private Sub _ServiceSubscribers_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _ServiceSubscribers.CollectionChanged
  End Sub

#Region "Channel Sync Events"

  ''' <summary>
  ''' allow for alerts to be sent to the subscriber about playout activities
  ''' </summary>
  Public Function SubscribeToServiceEvents(ByVal subscriberDescription As String, ByVal yourConnectionReference As String) As IPlayoutDuplexSvc.ReturnCodeEnum Implements IPlayoutDuplexSvc.SubscribeToServiceEvents
    '-------------------------------------------------------------------------------------------------------------------------------------------------
    '2023.06.12 MM-1068
    If _ShutDownInProgress = True Then
      ' Refused before any lookup, so a subscribe arriving during shutdown never reaches the
      ' subscriber list.
      Return RemoteMyriadPlayoutService.IPlayoutDuplexSvc.ReturnCodeEnum.ServiceShuttingDown
    End If

    Try
      ' OperationContext.Current belongs to the calling request, so the subscriber has to be built
      ' here on the service call thread.
      Dim newOne As New PlayoutSvcSubscriber(subscriberDescription, yourConnectionReference, OperationContext.Current)

      'If they already subscribed, then remove that one and allow for a new subscription
      Dim oldOne As PlayoutSvcSubscriber = (From s In _ServiceSubscribers Where s.ConnectionReference = yourConnectionReference Select s).FirstOrDefault()
      ' A client re-subscribing with the same connection reference has its old entry closed and
      ' removed first, so each reference holds at most one subscription.
      If oldOne IsNot Nothing Then
        TriggerHistoryItemEvent(String.Format("Removing old subscription for '{0}'", oldOne.Description), LoggingLevelEnum.Minor)
        RemoveSubscriberByCallback(oldOne.CallbackIComm)
      End If

      'If we already have a subscriber with the same callback, then we don't want to add one...
      If (From s In _ServiceSubscribers Where s.CallbackIPAddress = newOne.CallbackIPAddress And s.CallbackPort = newOne.CallbackPort Select s).Count() > 0 Then
        ' Reached when another entry already has the same callback IP address and port, even under
        ' a different connection reference; the caller gets AlreadySubscribed and nothing is
        ' added.
        TriggerHistoryItemEvent(String.Format("Ignoring re-subscription for '{0}'", newOne.Description), LoggingLevelEnum.Minor)
        Return IPlayoutDuplexSvc.ReturnCodeEnum.AlreadySubscribed
      End If

      ' Marks the new subscriber as active before it is added.
      newOne.HasCommunicated()
      'Infinity +1 Timeout code...
      Try
        ' Invoke runs the add on the application's dispatcher thread and blocks until it is done,
        ' so the observable collection is changed only on that thread.
        Application.Current.Dispatcher.Invoke(
          Sub()
            _ServiceSubscribers.Add(newOne)
            AddHandler newOne.CallbackClosedEvent, AddressOf ServiceSubscriberClosedEventHandler
          End Sub)
      Catch ex As Exception
        ' A dispatcher failure gives InvokeFailure and leaves the subscriber out of the list.
        Return IPlayoutDuplexSvc.ReturnCodeEnum.InvokeFailure
      End Try

      Return IPlayoutDuplexSvc.ReturnCodeEnum.Success

    Catch ex As Exception
      ' Any other failure, including building the subscriber, is reported as RemoveFailure.
      Return IPlayoutDuplexSvc.ReturnCodeEnum.RemoveFailure
    End Try
  End Function

  ''' <summary>
  ''' helper stop this comm object causing a timeout when being accessed by the client
  ''' </summary>
  Public Function UnSubscribeFromServiceEvents() As IPlayoutDuplexSvc.ReturnCodeEnum Implements IPlayoutDuplexSvc.UnSubscribeFromServiceEvents
    '------------------------------------------------------------------------------------------------------
    Try
      ' The caller's callback channel is the key for finding its subscription, since subscribers
      ' are matched by that channel reference.
      Dim callBackClient As IPlayoutSvcCallback = OperationContext.Current.GetCallbackChannel(Of IPlayoutSvcCallback)()
      If callBackClient Is Nothing Then Return IPlayoutDuplexSvc.ReturnCodeEnum.RemoveFailure
      Dim s As PlayoutSvcSubscriber = GetSubscriberByCallback(callBackClient)
      ' The lookup only supplies a name for the log line; the removal works on the callback
      ' itself.
      TriggerHistoryItemEvent(String.Format("Removing subscription for '{0}'", If(s Is Nothing, "unknown", s.Description)))
      Return RemoveSubscriberByCallback(callBackClient)

    Catch ex As Exception
      'Infinity +10
      Return IPlayoutDuplexSvc.ReturnCodeEnum.RemoveFailure
    End Try
  End Function

  Private Function GetSubscriberByCallback(ByVal callback As IPlayoutSvcCallback) As PlayoutSvcSubscriber
    '-----------------------------------------------------------------------------------------------
    'Infinity +11 optimisation use Firstordefault
    If callback Is Nothing Then Return Nothing
    ' Matches by reference identity (Is), so only the exact channel object stored at subscribe
    ' time is found.
    Dim s As PlayoutSvcSubscriber = (From x In _ServiceSubscribers Where x.CallbackClient Is callback Select x).FirstOrDefault()
    Return s
  End Function

  Private Function RemoveSubscriberByCallback(ByVal playercallback As IPlayoutSvcCallback) As IPlayoutDuplexSvc.ReturnCodeEnum
    '---------------------------------------------------------------------
    If playercallback Is Nothing Then Return IPlayoutDuplexSvc.ReturnCodeEnum.RemoveFailure
    Try
      'Infinity +11: Optimise the code and reduce TimeoutEx failures
      Dim s As PlayoutSvcSubscriber = (From x In _ServiceSubscribers Where x.CallbackClient Is playercallback Select x).FirstOrDefault()
      ' A callback with no matching entry returns NotSubscribed, with nothing closed or removed.
      If s Is Nothing Then Return IPlayoutDuplexSvc.ReturnCodeEnum.NotSubscribed

      'Infinity +1
      Try
        ' Detaching, closing and removing all run together on the dispatcher thread, and the
        ' handler is detached first so Close does not re-enter this method through the closed
        ' event.
        Application.Current.Dispatcher.Invoke(
          Sub()
            RemoveHandler s.CallbackClosedEvent, AddressOf ServiceSubscriberClosedEventHandler
            Dim progress As String = "Removing subscriber from channel"
            Append(progress, DebugMode.Normal, DebugIndent.None)
            With s.CallbackIComm
              ' A faulted channel is aborted first; after that it is closed only if it is not yet
              ' Closed.
              If .State = CommunicationState.Faulted = True Then .Abort()
              If .State = CommunicationState.Closed = False Then .Close()
            End With
            _ServiceSubscribers.Remove(s)
          End Sub)
      Catch ex As Exception
        Return IPlayoutDuplexSvc.ReturnCodeEnum.InvokeFailure
      End Try

      Return IPlayoutDuplexSvc.ReturnCodeEnum.Success

    Catch ex As Exception
      Return IPlayoutDuplexSvc.ReturnCodeEnum.RemoveFailure
    End Try
  End Function

  ''' <summary>
  ''' Called when a subscriber's callback channel closes; it removes the matching entry in the same
  ''' way as an explicit unsubscribe.
  ''' </summary>
  Private Sub ServiceSubscriberClosedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    '-----------------------------------------------------------------------------------------
    Dim callBackClient As IPlayoutSvcCallback = sender
    Dim s As PlayoutSvcSubscriber = GetSubscriberByCallback(callBackClient)
    TriggerHistoryItemEvent(String.Format("Removing subscription due to connection closed '{0}'", If(s Is Nothing, "unknown", s.Description)))
    ' The return code is ignored; a channel that is already gone simply gives NotSubscribed.
    RemoveSubscriberByCallback(callBackClient)
  End Sub

  Private Sub RemoveFaultedSubscribers(ByVal faultedSubscribers As List(Of PlayoutSvcSubscriber))
    '--------------------------------------------------------------------------------------------
    If faultedSubscribers Is Nothing OrElse faultedSubscribers.Count = 0 Then Return
    EnterMethod()
    Dim progress As String = $"Removing {faultedSubscribers.Count} faulted subscribers"
    Append(progress, DebugMode.Normal, DebugIndent.None)
    For Each One In faultedSubscribers
      ' A failure while building the log text is ignored so that it cannot stop the subscriber
      ' from being removed.
      Try
        progress = $"Removing {One.ClientIpAddress} : '{One.Description}'"
        Append(progress, DebugMode.Normal, DebugIndent.None)
      Catch vEx As Exception

      End Try
      'Infinity +11 : Reduce Timeouts and improve flow
      Try
        RemoveHandler One.CallbackClosedEvent, AddressOf ServiceSubscriberClosedEventHandler
        With One.CallbackIComm
          ' Abort and Close run unconditionally, and any error they raise is swallowed, because
          ' these channels have already failed.
          .Abort()
          .Close()
        End With
      Catch vEx As Exception

      End Try
      ' Each subscriber is removed from the list even when detaching or closing threw.
      _ServiceSubscribers.Remove(One)
    Next
    ExitMethod()
  End Sub
#End Region

#Region "Misc Service Methods"

  Public Function SettingsGetProfileName() As String Implements IPlayoutSimpleSvc.SettingsGetProfileName
    ' Each call is counted in metrics before the profile name is returned.
    MetricsWatcher.TrackEvent("SettingsGetProfileName")

    ' Returns the name held in the playout settings passed to the constructor.
    Return _PlayoutSettings.ProfileName
  End Function

#End Region

End Class

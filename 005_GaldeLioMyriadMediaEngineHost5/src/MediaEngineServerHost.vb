Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports Prism.Commands

Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine

'''' <summary>
'''' Methods relating to the engine host
'''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True)>
Public Class MediaEngineServerHost
    Implements IMediaEngineServer
    Implements INotifyPropertyChanged


#Region "Notification"

    ''' <summary>
    ''' Raised synchronously on whichever thread calls NotifyPropertyChanged; the setters below call
    ''' it from service, timer or dispatcher threads alike, so handlers cannot assume the UI thread.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ' === History ===
    Public Event LogHistoryItemEvent(item As AppLogItemStruct)

    ''' <summary>
    ''' Gate for every local history message: an item is raised only when the configured
    ''' LoggingLevel is at least the level the message requires. So the Detailed-level Ping and
    ''' PlayLogs messages appear only when the setting is raised that far.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(ByVal details As String, ByVal requiredLoggingLevel As LoggingLevelEnum)
        If My.Application.EngineHostSettings.LoggingLevel >= requiredLoggingLevel Then
            RaiseEvent LogHistoryItemEvent(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.ApplicationLog, details))
        End If
    End Sub

    ''' <summary>
    ''' Attributes a message to the calling subscriber. With a WCF context, the callback channel is
    ''' looked up in _EngineSubscribers and " by &lt;description&gt;" is appended, or " by a
    ''' subscriber" if the channel is not registered. With no context, as when the UI command runs,
    ''' the text is logged unchanged.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(ByVal details As String, ByVal context As OperationContext, ByVal requiredLoggingLevel As LoggingLevelEnum)
        If context Is Nothing Then
            TriggerHistoryItemEvent(details, requiredLoggingLevel)
            Return
        End If

        Dim callback As IMediaEngineServerCallback = context.GetCallbackChannel(Of IMediaEngineServerCallback)()
        Dim sub1 = GetSubscriberByCallback(callback)
        TriggerHistoryItemEvent(String.Format("{0} by {1}", details, If(sub1 Is Nothing, "a subscriber", sub1.Description)), requiredLoggingLevel)
    End Sub

    ''' <summary>
    ''' Forwards items from the per-player remote hosts unchanged. No LoggingLevel check is applied
    ''' here, so any filtering is up to those hosts.
    ''' </summary>
    Private Sub HandlePlayerHostLogHistoryItemEvent(item As AppLogItemStruct)
        RaiseEvent LogHistoryItemEvent(item)
    End Sub

    ' Media Engine
    Private WithEvents _MediaEngine As MediaEngine
    ''' <summary>
    ''' The Media Engine for the service
    ''' </summary>
    Public Property MediaEngine As MediaEngine
        Get
            ' The backing field is declared WithEvents, so assigning it through this property also
            ' moves the NewPlayLogsAvailableEvent handler to the new engine.
            Return _MediaEngine
        End Get
        Set(value As MediaEngine)
            ' Assigning Nothing while the field is already Nothing still raises PropertyChanged,
            ' because the first test short-circuits. Assigning the same instance twice raises
            ' nothing.
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
                NotifyPropertyChanged("MediaEngine")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh engine from the named profile, creates its players, and wires each player's
    ''' ActionEvent to the fallback logic. It must succeed before StartupListeners, which
    ''' dereferences _MediaEngine to create one remote host per player.
    ''' </summary>
    Public Function LoadMediaEngine(ByVal profileName As String, ByVal silentMode As Boolean) As Boolean
        ' ==================================
        ' Load the profile
        ' ==================================
        BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' In VB a Nothing string compares equal to "", so both a missing and an empty profile name
        ' are rejected here.
        If profileName = "" Then
            BRDebug.ReportError("loading the Media Engine because no profile was supplied", Nothing, silentMode)
            BRDebug.ExitMethod2(DebugMode.Normal, "no profilename")
            Return False
        End If

        ' Setup the Media Engine
        MediaEngine = New MediaEngine()

        ' Load the profile
        With MediaEngine
            ' The new engine is already assigned to MediaEngine before this call, so a failed load
            ' still leaves that instance in place when False is returned.
            If Not .LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, profileName, "", silentMode) Then
                BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to load profile")
                Return False
            End If

            ' ==========================================
            ' Create the players for the Media Engine
            ' ==========================================
            If Not .CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, silentMode) Then
                BRDebug.ExitMethod2(DebugMode.Normal, "mediaEngine failed to create it's players")
                Return False
            End If

            ' Process for every player
            For loopCounter = 1 To .MediaPlayers.NumberPlayers
                ' Players is indexed with keys 1 to NumberPlayers; the loops in GetPlayersState
                ' and StartupListeners use the same 1-based range.
                Dim player As MediaPlayerBase = .MediaPlayers.Players(loopCounter)

                ' Disable reporting errors
                player.SetReportErrors(False)

                ' Config the Action event handler
                AddHandler player.ActionEvent, New MediaPlayerBase.ActionEventEventHandler(AddressOf _MediaEngine_ActionEventHandler)
            Next
        End With

        ' Success means the profile loaded, the players were created, and each player had its
        ' handler attached.
        BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function

    ''' <summary>
    ''' Reverses LoadMediaEngine. Player handlers are detached before the players are terminated, so
    ''' their final Closed actions do not reach _MediaEngine_ActionEventHandler and try to start the
    ''' fallback list on a dying engine.
    ''' </summary>
    Public Sub TerminateMediaEngine()
        BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' If not running then exit
        If _MediaEngine Is Nothing Then
            ' Calling this twice, or before any load, is harmless.
            BRDebug.ExitMethod("No engine to terminate")
            Return
        End If

        ' RemoveHandler with a freshly built delegate works because VB delegate equality compares
        ' the target object and method, not the delegate instance.
        With _MediaEngine

            ' Process for every player
            For Each player In .MediaPlayers.Players.Values
                ' Clear the Action event handler
                RemoveHandler player.ActionEvent, New MediaPlayerBase.ActionEventEventHandler(AddressOf _MediaEngine_ActionEventHandler)
            Next

            ' Terminate the players in the Media Engine
            .TerminatePlayers()

        End With

        ' Remove the Media Engine
        MediaEngine = Nothing

        ' Setting MediaEngine to Nothing also detaches the WithEvents play-log handler from the
        ' old engine.
        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Any player closing is treated as a chance to start the fallback list.
    ''' StartFallbackListPlayingAsync then applies all the conditions: no subscribers, every player
    ''' stopped, and a non-empty list.
    ''' </summary>
    Private Sub _MediaEngine_ActionEventHandler(sender As MediaPlayerBase, ByVal e As MediaPlayerState.PlayerEventArgs)
        ' Handle the event that depends on the type of event
        Select Case e.Action
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                ' The fallback list is built in New with MediaId -99, and
                ' ExecuteStopAndClearFallbackListCommand searches for the same id. A closing item
                ' carrying it is therefore the fallback list itself, so the running flag is
                ' cleared, which notifies subscribers, before a restart is tried. Any other close
                ' attempts a start without touching the flag.
                If e.MediaItem IsNot Nothing AndAlso e.MediaItem.MediaId = -99 Then
                    FallbackListIsRunning = False
                    StartFallbackListPlaying()
                Else
                    StartFallbackListPlaying()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Pushes the new play-log count to every open subscriber. Failures are collected instead of
    ''' acted on mid-loop, so one timed-out client does not stop the others from being told.
    ''' </summary>
    Private Sub _MediaEngine_NewPlayLogsAvailableEvent(ByVal sender As MediaEngine, ByVal e As MediaEngine.NewPlayLogsAvailableEventArgs) Handles _MediaEngine.NewPlayLogsAvailableEvent
        If _EngineSubscribers Is Nothing Then
            Return
        End If

        Dim fSubs As New List(Of EngineSubscriber)
        ' The loop walks a snapshot copy, so the live collection can change during the callbacks,
        ' for example through a reentrant unsubscribe or a dispatcher removal, without
        ' invalidating the enumeration.
        For Each sub1 As EngineSubscriber In New List(Of EngineSubscriber)(_EngineSubscribers)

            Dim subEach As EngineSubscriber = sub1
            Try
                ' Channels that are closing or faulted are skipped silently rather than counted as
                ' failures.
                If subEach.CallbackIComm.State = CommunicationState.Opened Then
                    If BRDebug.DebugMode = DebugMode.Maximum Then BRDebug.Append(String.Format("Sending PlayLogsAvailable to '{0}'", subEach.Description), DebugMode.Normal, DebugIndent.None)
                    subEach.Subscriber.PlayLogsAvailable(e.Count)
                End If
            Catch teo As TimeoutException
                fSubs.Add(sub1)
                ' The true argument appears to report the error silently; the returned text is
                ' then copied into the host history at Normal level.
                Dim tx = BRDebug.ReportError("calling back 'PlayLogsAvailable' for a media engine remote subscriber because it timed-out", teo, True)
                TriggerHistoryItemEvent(tx, LoggingLevelEnum.Normal)
            Catch ex As Exception
                fSubs.Add(sub1)
                Dim tx = BRDebug.ReportError("calling back 'PlayLogsAvailable' for a media engine remote subscriber ", ex, True)
                TriggerHistoryItemEvent(tx, LoggingLevelEnum.Normal)

            End Try

        Next

        ' Remove faulted subscribers
        RemoveFaultedSubscribers(fSubs)
    End Sub

    ''' <summary>
    ''' Created in StartupListeners and set to Nothing in ShutdownListeners. A Nothing value is how
    ''' ShutdownListeners recognises that listening is not running.
    ''' </summary>
    Private WithEvents _ServiceHost As ServiceModel.ServiceHost

    ''' <summary>
    ''' VB creates the backing field _RemotePlayerHosts for this auto-property, which is the name
    ''' the rest of the class uses. Additions and clears are marshalled through the application
    ''' dispatcher.
    ''' </summary>
    Public ReadOnly Property RemotePlayerHosts As New ObservableCollection(Of MediaPlayerRemoteHost)

    ''' <summary>
    ''' One-shot 10-second timer. AutoReset is False and the Elapsed handler restarts it only after
    ''' a check finishes, so two checks can never overlap even if one runs long.
    ''' </summary>
    Private WithEvents _CheckTimer As Timers.Timer
    Public Const ClientExpiryTimeoutMins As Single = 2.5

    ''' <summary>
    ''' True only while ShutdownListeners runs. SubscribeToEngineEvents returns ServerShuttingDown
    ''' during that window, so no client can join a host that is being closed.
    ''' </summary>
    Private _ShutDownInProgress As Boolean

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. The Nothing test stops a tick
    ''' that fires just as ShutdownListeners clears the field from rescheduling itself.
    ''' </summary>
    Private Sub _CheckTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _CheckTimer.Elapsed
        If _CheckTimer IsNot Nothing Then
            ' Check the subscribers and restart the timer
            CheckSubscribersAlive()
            ' Restarting only after the check keeps a fixed 10-second gap between the end of one
            ' check and the start of the next.
            _CheckTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Removes any subscriber that has not communicated within the timeout
    ''' </summary>
    Private Sub CheckSubscribersAlive()
        ' Runs on the timer's thread-pool thread and reads both subscriber collections without the
        ' dispatcher, iterating a copy of the engine subscribers.
        BRDebug.EnterMethod(DebugMode.Maximum)

        ' Check the remote player hosts
        For Each remoteHost As MediaPlayerRemoteHost In _RemotePlayerHosts
            ' Each remote player host applies its own expiry to its own clients.
            remoteHost.CheckSubscribersAlive()
        Next

        Dim expiredSubs As New List(Of EngineSubscriber)
        For Each sub1 As EngineSubscriber In New List(Of EngineSubscriber)(_EngineSubscribers)
            With sub1
                ' A subscriber expires once the current time passes its last contact plus the
                ' SubscriberTimeOut setting. For example, with a 2-minute timeout and last contact
                ' at time T, the first check after T+2:00 flags it. Ping and successful callbacks
                ' refresh the contact record through HasCommunicated.
                If Now > .LastCommunicationTime + My.Settings.SubscriberTimeOut Then
                    expiredSubs.Add(sub1)
                End If
            End With
        Next

        ' Remove expired subscribers
        RemoveFaultedSubscribers(expiredSubs)

        BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub

    ''' <summary>
    ''' Keep-alive for subscribers. It refreshes the caller's contact time so CheckSubscribersAlive
    ''' does not expire it. A ping from an unregistered channel still returns Success but refreshes
    ''' nothing.
    ''' </summary>
    Public Function Ping() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.Ping
        Try
            Dim callback As IMediaEngineServerCallback = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerCallback)()
            Dim sub1 = GetSubscriberByCallback(callback)
            If sub1 IsNot Nothing Then
                sub1.HasCommunicated()
                TriggerHistoryItemEvent("Ping from " & sub1.Description, LoggingLevelEnum.Detailed)
            Else
                TriggerHistoryItemEvent("Unknown Ping recieved!", LoggingLevelEnum.Detailed)
            End If
            Return IMediaEngineServer.ReturnCodeEnum.Success
        Catch ex As Exception
            ' Reached, for example, when OperationContext.Current is Nothing because the call did
            ' not arrive through WCF. The failure is only traced at Maximum debug level and
            ' returned as PingError.
            BRDebug.Append("MediaEngineServiceHost: Error in incoming Ping request: " & ex.Message, DebugMode.Maximum, DebugIndent.None)
            Return IMediaEngineServer.ReturnCodeEnum.PingError
        End Try
    End Function

    ''' <summary>
    ''' Starts the service host and the remote player hosts listening
    ''' </summary>
    Public Function StartupListeners(ByVal portNumber As Integer, ByVal silentMode As Boolean) As Boolean
        BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Create the base address
        Dim baseAddresses(0) As Uri
        Dim address As String = ""
        Try
            address = String.Format("net.tcp://{0}:{1}/MyriadMediaEngine5", Net.Dns.GetHostName(), ModGeneral.ToInvariantString(portNumber))
            baseAddresses(0) = New Uri(address)
        Catch ex As Exception
            BRDebug.ReportError(String.Format("creating the base address for the Media Engine to listen on ('{0}')", address), ex, silentMode)
            BRDebug.ExitMethod2(DebugMode.Normal, "failed to create address")
            Return False
        End Try

        ' Create the service host
        Try
            ' Passing this instance makes the host serve a singleton. WCF accepts that only with
            ' the InstanceContextMode.Single set on the class attribute, and the Reentrant
            ' concurrency mode lets calls back into the service re-enter while a callback is in
            ' progress.
            _ServiceHost = New ServiceHost(Me, baseAddresses)
            ' The same EngineMessageTimeOut setting bounds host close and, below, binding send and
            ' close, so a dead client can stall a callback for at most that long.
            _ServiceHost.CloseTimeout = My.Settings.EngineMessageTimeOut
        Catch ex As Exception
            BRDebug.ReportError(String.Format("creating the Service Host for the Media Engine on address '{0}'", baseAddresses(0).ToString()), ex, silentMode)
            BRDebug.ExitMethod2(DebugMode.Normal, "failed to create the service host")
            Return False
        End Try

        ' Configure and open the service host
        Try
            With _ServiceHost
                ' Behaviours that already exist, for example from configuration, are adjusted in
                ' place rather than added again; adding a second behaviour of the same type would
                ' throw when the host opens.
                Dim smb As ServiceMetadataBehavior = .Description.Behaviors.Find(Of ServiceMetadataBehavior)()
                If smb Is Nothing Then
                    smb = New ServiceMetadataBehavior()
                    smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
                    .Description.Behaviors.Add(smb)
                Else
                    smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
                End If

                Dim sdb As ServiceDebugBehavior = .Description.Behaviors.Find(Of ServiceDebugBehavior)()
                If sdb Is Nothing Then
                    .Description.Behaviors.Add(New ServiceDebugBehavior With {.IncludeExceptionDetailInFaults = True})
                Else
                    sdb.IncludeExceptionDetailInFaults = True
                End If

                .AddServiceEndpoint("IMetadataExchange", MetadataExchangeBindings.CreateMexTcpBinding(), "mex")

                ' The second argument enables reliable sessions. Together with the infinite
                ' InactivityTimeout set below, a silent client's session is never dropped by WCF,
                ' so idle clients are detected only by the check timer against SubscriberTimeOut.
                Dim tcpBinding As New NetTcpBinding(SecurityMode.None, True)
                Dim sessionElement As New ReliableSessionBindingElement With {.MaxPendingChannels = 1024}
                Dim reliableSession As New OptionalReliableSession(sessionElement) With {.Enabled = True, .InactivityTimeout = TimeSpan.MaxValue}
                tcpBinding.ReliableSession = reliableSession
                tcpBinding.SendTimeout = My.Settings.EngineMessageTimeOut
                tcpBinding.CloseTimeout = My.Settings.EngineMessageTimeOut
                .AddServiceEndpoint(GetType(IMediaEngineServer), tcpBinding, "")

                ' Open must come after every behaviour and endpoint is added, because the
                ' description is fixed once the host is open.
                .Open()
                TriggerHistoryItemEvent(String.Format("Listening on Port {0}", ModGeneral.ToInvariantString(portNumber)), LoggingLevelEnum.Normal)
            End With
        Catch ex As CommunicationException
            ' CommunicationException is caught before the general handler, for example when the
            ' port is already in use, so its message is labelled as a communication problem in the
            ' history.
            TriggerHistoryItemEvent(String.Format("Failed to listen due to a communication problem '{0}'", ex.Message), LoggingLevelEnum.Normal)
            BRDebug.ReportError("opening the Service Host for the Media Engine Host (communications problem)", ex, silentMode)
            BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (Comms exception)")
            Return False
        Catch ex As Exception
            TriggerHistoryItemEvent(String.Format("Failed to listen due to a problem '{0}'", ex.Message), LoggingLevelEnum.Normal)
            BRDebug.ReportError("opening the Service Host for the Media Engine Host", ex, silentMode)
            BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (General Exception)")
            Return False
        End Try

        ' Create a remote host for every player
        For playerCtr = 1 To _MediaEngine.Settings.NumberPlayers
            ' Every remote player host receives the same portNumber; MediaPlayerRemoteHost decides
            ' its own address from the player it wraps.
            BRDebug.Append("Creating Remote Player Host for player " & playerCtr.ToString(), DebugMode.Normal, DebugIndent.None)
            Dim remoteHost As New MediaPlayerRemoteHost(_MediaEngine.MediaPlayers.Players(playerCtr))
            AddHandler remoteHost.LogHistoryItemEvent, AddressOf HandlePlayerHostLogHistoryItemEvent
            ' The result of StartupListener is not checked, so this method still returns True when
            ' a player host fails to listen.
            remoteHost.StartupListener(portNumber, silentMode)
            ' The add is marshalled synchronously onto the WPF dispatcher so the
            ' ObservableCollection raises its change events on that thread. Invoke blocks until
            ' the add is done.
            Application.Current.Dispatcher.Invoke(
                Sub()
                    _RemotePlayerHosts.Add(remoteHost)
                End Sub)
        Next

        ' Start the check timer
        BRDebug.Append("Creating check timer", DebugMode.Normal, DebugIndent.None)
        ' Started only after the service is open. A failed start therefore returns before any
        ' timer exists, and ShutdownListeners sees no timer to stop.
        _CheckTimer = New Timers.Timer(10000)
        With _CheckTimer
            .AutoReset = False
            .Start()
        End With

        BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    ''' <summary>
    ''' Informs the subscribers and shuts down the service host and remote player hosts
    ''' </summary>
    Public Sub ShutdownListeners()
        ' The order matters: block new subscriptions, stop expiry checks, warn clients, wait,
        ' close the service host, drop every subscriber, then close the per-player hosts.
        BRDebug.EnterMethod2(DebugMode.Normal, "")

        If _ServiceHost Is Nothing Then
            BRDebug.ExitMethod2(DebugMode.Normal, "not running")
            Return
        End If

        ' Set before any callbacks so that SubscribeToEngineEvents, which can re-enter under
        ' Reentrant concurrency, refuses new subscriptions for the rest of shutdown.
        _ShutDownInProgress = True
        TriggerHistoryItemEvent("Shutting down", LoggingLevelEnum.Normal)

        ' Stop the check timer
        If _CheckTimer IsNot Nothing Then
            ' Clearing the field as well makes a tick already queued on the thread pool skip both
            ' its check and its restart.
            _CheckTimer.Stop()
            _CheckTimer = Nothing
        End If

        If _EngineSubscribers IsNot Nothing Then
            ' Inform the subscribers
            Dim fSubs As New List(Of EngineSubscriber)
            For Each sub1 As EngineSubscriber In New List(Of EngineSubscriber)(_EngineSubscribers)
                With sub1
                    Try
                        If .CallbackIComm.State = CommunicationState.Opened Then
                            TriggerHistoryItemEvent(String.Format("Informing subscriber the engine is shutting down '{0}'", .Description), LoggingLevelEnum.Normal)
                            ' HasCommunicated runs only after ServerTerminating returns, so a
                            ' client that times out is collected as faulted rather than marked
                            ' alive.
                            .Subscriber.ServerTerminating()
                            .HasCommunicated()
                        End If
                    Catch teo As TimeoutException
                        fSubs.Add(sub1)
                        BRDebug.ReportError("calling back the ServerTerminating for a media engine remote subscriber because it timed-out", teo, False)
                    Catch ex As Exception
                        fSubs.Add(sub1)
                        BRDebug.ReportError("calling back the ServerTerminating for a media engine remote subscriber ", ex, False)
                    End Try
                End With
            Next

            ' Remove faulted subscribers
            RemoveFaultedSubscribers(fSubs)

            ' Gives the ServerTerminating callbacks a second to reach their clients before the
            ' host is aborted beneath them.
            Thread.Sleep(1000)

            ' Close the service host
            If _ServiceHost IsNot Nothing Then
                Try
                    BRDebug.Append("Aborting/Closing the service host", DebugMode.Normal, DebugIndent.None)
                    ' Abort drops all channels at once instead of waiting out a graceful close of
                    ' each session. The Close after it runs only if the host did not reach Closed.
                    _ServiceHost.Abort()
                    If _ServiceHost.State <> CommunicationState.Closed Then
                        _ServiceHost.Close()
                    End If
                Catch ex As Exception
                    BRDebug.ReportError("aborting/closing the service host", ex, False)
                End Try
                ' Closing the host sits inside the subscriber branch, so the host is closed and
                ' cleared only while _EngineSubscribers is not Nothing.
                _ServiceHost = Nothing
            End If

            ' Remove all the subscribers
            Do While _EngineSubscribers.Count <> 0
                ' The collection is drained from index 0 until it is empty, rather than by For
                ' Each, because each pass removes the item it just read.
                Dim engineSub As EngineSubscriber = _EngineSubscribers(0)
                Try
                    TriggerHistoryItemEvent(String.Format("Removing subscriber due to engine shutting down '{0}'", engineSub.Description), LoggingLevelEnum.Normal)
                    ' The closed handler is detached before the channel is closed, so a close
                    ' event raised by that channel cannot call RemoveSubscriberByCallback for a
                    ' subscriber this loop is already removing.
                    RemoveHandler engineSub.CallbackClosedEvent, AddressOf EngineSubscriberClosedEventHandler
                    BRDebug.Append("Removing Subscriber", DebugMode.Normal, DebugIndent.None)
                    With engineSub.CallbackIComm
                        ' A faulted channel cannot be closed gracefully, so it is aborted first.
                        ' The state test that follows skips Close once the channel is already
                        ' Closed.
                        If .State = CommunicationState.Faulted Then
                            .Abort()
                        End If
                        If .State <> CommunicationState.Closed Then
                            .Close()
                        End If
                    End With
                Catch ex As Exception
                    BRDebug.ReportError("removing a Subscriber", ex, True)
                End Try
                ' Runs even if the close threw, so the loop always shrinks and ends. When the last
                ' subscriber goes, CollectionChanged sees a count of 0 and asks the fallback list
                ' to start.
                _EngineSubscribers.Remove(engineSub)
            Loop
        End If

        ' Shut down the remote player hosts
        If _RemotePlayerHosts IsNot Nothing AndAlso _RemotePlayerHosts.Count > 0 Then
            ' Enumerating, shutting down and clearing all run in one dispatcher call, so the
            ' collection cannot change between the loop and Clear.
            Application.Current.Dispatcher.Invoke(
                Sub()
                    BRDebug.Append("Shutting down remote player hosts", DebugMode.Normal, DebugIndent.None)
                    For Each remoteHost As MediaPlayerRemoteHost In _RemotePlayerHosts
                        remoteHost.ShutdownListener()
                        RemoveHandler remoteHost.LogHistoryItemEvent, AddressOf HandlePlayerHostLogHistoryItemEvent
                    Next
                    _RemotePlayerHosts.Clear()
                End Sub)
        End If

        TriggerHistoryItemEvent("Shutdown.", LoggingLevelEnum.Normal)
        ' Reset at the end so the same instance can listen and accept subscriptions again after a
        ' later StartupListeners.
        _ShutDownInProgress = False
        BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' WithEvents makes every add or remove run _EngineSubscribers_CollectionChanged, which is what
    ''' ties subscriber presence to the fallback list.
    ''' </summary>
    Private WithEvents _EngineSubscribers As New ObservableCollection(Of EngineSubscriber)

    Public Property EngineSubscribers As ObservableCollection(Of EngineSubscriber)
        Get
            Return _EngineSubscribers
        End Get
        Private Set(ByVal value As ObservableCollection(Of EngineSubscriber))
            ' The setter is private, and nothing in this class replaces the collection; all
            ' changes go through Add and Remove.
            If _EngineSubscribers Is Nothing OrElse Not _EngineSubscribers.Equals(value) Then
                _EngineSubscribers = value
                NotifyPropertyChanged("EngineSubscribers")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Only a flag: AddEventHandlers and RemoveEventHandlers toggle it and attach nothing.
    ''' </summary>
    Private _RegisteredForEvents As Boolean

    ''' <summary>
    ''' Runs on whichever thread changed the collection. Subscriptions and dispatcher removals go
    ''' through the dispatcher, while the shutdown drain and its removals run on the caller's
    ''' thread.
    ''' </summary>
    Private Sub _EngineSubscribers_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _EngineSubscribers.CollectionChanged
        ' Any subscriber cancels a pending fallback start. A fallback list that is already playing
        ' is left alone, because the token is checked only before and after the 200 ms delay in
        ' StartFallbackListPlayingAsync.
        If _EngineSubscribers.Count > 0 Then
            ' Stop the Fallback List playing
            CancelStartFallbackListPlaying()
        Else
            ' Start the Fallback List playing
            StartFallbackListPlaying()
        End If
    End Sub

    ''' <summary>
    ''' Registers the calling WCF channel for engine callbacks. Return codes: ServerShuttingDown
    ''' during shutdown, AlreadySubscribed, Success, DispatcherError if the dispatcher add throws,
    ''' and GeneralError for any other failure.
    ''' </summary>
    Public Function SubscribeToEngineEvents(ByVal subscriberDescription As String, ByVal yourConnectionReference As String) As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.SubscribeToEngineEvents
        If _ShutDownInProgress Then
            Return IMediaEngineServer.ReturnCodeEnum.ServerShuttingDown
        End If

        If Not _RegisteredForEvents Then
            AddEventHandlers()
        End If

        Try
            ' The new EngineSubscriber is built from the current operation context before any
            ' checks, and is simply discarded if it is rejected below.
            Dim newSub As New EngineSubscriber(subscriberDescription, yourConnectionReference, OperationContext.Current)

            ' Remove any old subscription with the same connection reference
            Dim oldSub As EngineSubscriber = (From p In _EngineSubscribers Where p.ConnectionReference = yourConnectionReference Select p).FirstOrDefault()
            ' Lets a client that reconnected on a new channel, but kept its connection reference,
            ' replace its stale entry instead of being listed twice.
            If oldSub IsNot Nothing Then
                TriggerHistoryItemEvent(String.Format("Removing old subscription for '{0}'", oldSub.Description), LoggingLevelEnum.Normal)
                RemoveSubscriberByCallback(CType(oldSub.CallbackIComm, IMediaEngineServerCallback))
            End If

            ' Ignore if already subscribed on this channel
            If (From p In _EngineSubscribers Where p.CallbackIComm Is newSub.CallbackIComm Select p).Count() > 0 Then
                TriggerHistoryItemEvent(String.Format("Ignoring re-subscription for '{0}'", newSub.Description), LoggingLevelEnum.Normal)
                Return IMediaEngineServer.ReturnCodeEnum.AlreadySubscribed
            End If

            ' Stamps the contact time before the subscriber is listed, so a check-timer tick
            ' between the add and the first Ping cannot expire it.
            newSub.HasCommunicated()

            Try
                ' Invoke is synchronous, so by the time Success is returned the subscriber is in
                ' the collection and CollectionChanged has already cancelled any pending fallback
                ' start.
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        TriggerHistoryItemEvent(String.Format("Added subscription for '{0}'", newSub.Description), LoggingLevelEnum.Normal)
                        _EngineSubscribers.Add(newSub)
                        AddHandler newSub.CallbackClosedEvent, AddressOf EngineSubscriberClosedEventHandler
                    End Sub)
                Return IMediaEngineServer.ReturnCodeEnum.Success
            Catch ex As Exception
                Return IMediaEngineServer.ReturnCodeEnum.DispatcherError
            End Try
        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.GeneralError
        End Try
    End Function

    ''' <summary>
    ''' Removes the caller by its callback channel. A channel that never subscribed gets
    ''' NotSubscribed from RemoveSubscriberByCallback.
    ''' </summary>
    Public Function UnSubscribeFromEngineEvents() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServer.UnSubscribeFromEngineEvents
        Try
            Dim callback As IMediaEngineServerCallback = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerCallback)()
            If callback Is Nothing Then
                Return IMediaEngineServer.ReturnCodeEnum.GeneralError
            End If

            Dim sub1 = GetSubscriberByCallback(callback)
            TriggerHistoryItemEvent(String.Format("Removing subscription for '{0}'", If(sub1 Is Nothing, "unknown", sub1.Description)), LoggingLevelEnum.Normal)
            Return RemoveSubscriberByCallback(callback)
        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.GeneralError
        End Try
    End Function

    ''' <summary>
    ''' Looks up by reference equality on the callback channel. It returns Nothing both for a
    ''' Nothing callback and for a channel that is not registered.
    ''' </summary>
    Private Function GetSubscriberByCallback(ByVal callback As IMediaEngineServerCallback) As EngineSubscriber
        If callback Is Nothing Then
            Return Nothing
        End If

        Return (From p In _EngineSubscribers Where p.CallbackIComm Is callback Select p).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Shared by explicit unsubscribes, replacement on re-subscription and channel-closed events.
    ''' It detaches the closed handler and removes the entry on the dispatcher thread, reporting
    ''' GeneralError, NotSubscribed, DispatcherError or Success.
    ''' </summary>
    Private Function RemoveSubscriberByCallback(ByVal playercallback As IMediaEngineServerCallback) As IMediaEngineServer.ReturnCodeEnum
        If playercallback Is Nothing Then
            Return IMediaEngineServer.ReturnCodeEnum.GeneralError
        End If

        Try
            Dim sub1 As EngineSubscriber = (From p In _EngineSubscribers Where p.CallbackIComm Is playercallback Select p).FirstOrDefault()
            If sub1 Is Nothing Then
                Return IMediaEngineServer.ReturnCodeEnum.NotSubscribed
            End If

            Try
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        RemoveHandler sub1.CallbackClosedEvent, AddressOf EngineSubscriberClosedEventHandler
                        ' If this removal empties the collection, CollectionChanged runs here on
                        ' the dispatcher thread and starts the fallback countdown.
                        _EngineSubscribers.Remove(sub1)
                    End Sub)
                Return IMediaEngineServer.ReturnCodeEnum.Success
            Catch ex As Exception
                Return IMediaEngineServer.ReturnCodeEnum.DispatcherError
            End Try
        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.GeneralError
        End Try
    End Function

    ''' <summary>
    ''' The event's sender is the callback channel itself, which is why it can be used directly as
    ''' the lookup key.
    ''' </summary>
    Private Sub EngineSubscriberClosedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim callback As IMediaEngineServerCallback = CType(sender, IMediaEngineServerCallback)
        Dim sub1 = GetSubscriberByCallback(callback)
        TriggerHistoryItemEvent(String.Format("Removing subscription due to connection closed '{0}'", If(sub1 Is Nothing, "unknown", sub1.Description)), LoggingLevelEnum.Normal)
        RemoveSubscriberByCallback(callback)
    End Sub

    ''' <summary>
    ''' Aborts and then closes the channel of each subscriber that failed or expired. Exceptions are
    ''' swallowed per item, so one broken channel does not stop the rest from being handled.
    ''' </summary>
    Private Sub RemoveFaultedSubscribers(ByVal faultedSubscribers As List(Of EngineSubscriber))
        If faultedSubscribers Is Nothing OrElse faultedSubscribers.Count = 0 Then
            Return
        End If

        For Each sub1 As EngineSubscriber In faultedSubscribers
            Try
                With sub1.CallbackIComm
                    .Abort()
                    .Close()
                End With
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Created once in New with MediaId -99 and never replaced afterwards. SetFallbackMediaList and
    ''' ClearFallbackMediaList change its items, not the instance.
    ''' </summary>
    Private _FallbackMediaList As MediaList

    Private _FallbackListIsRunning As Boolean

    ''' <summary>
    ''' Replaced with a fresh source after each cancel, so only the task started before the cancel
    ''' sees it. A later StartFallbackListPlaying gets a new, uncancelled token.
    ''' </summary>
    Private _CancelFallbackListTokenSource As New CancellationTokenSource
    ''' <summary>
    ''' At most one fallback start is in flight at a time. This holds the pending task until
    ''' StartFallbackListPlaying or CancelStartFallbackListPlaying finds it completed and clears it.
    ''' </summary>
    Private _StartFallbackPlayingTask As Task(Of Boolean)

    ''' <summary>
    ''' The Command to stop any clear any fallback audio
    ''' </summary>
    Public Property StopAndClearFallbackListCommand As New DelegateCommand(AddressOf ExecuteStopAndClearFallbackListCommand)

    ''' <summary>
    ''' Goes through the private property setter, so a PropertyChanged event is raised for
    ''' FallbackMediaList during construction.
    ''' </summary>
    Public Sub New()
        ' Set the Fallback Media List
        Dim fml As New MediaList With {.MediaId = -99}
        FallbackMediaList = fml
    End Sub

#Region "Parent/Child Host Methods and Events"

    ''' <summary>
    ''' Sets a flag only; the early return makes repeated calls from SubscribeToEngineEvents
    ''' harmless.
    ''' </summary>
    Friend Sub AddEventHandlers()
        If _RegisteredForEvents Then
            Return
        End If

        _RegisteredForEvents = True
    End Sub

    Friend Sub RemoveEventHandlers()
        _RegisteredForEvents = False
    End Sub

    ''' <summary>
    ''' Dereferences MediaEngine directly, so it requires a successful LoadMediaEngine.
    ''' </summary>
    Public Function GetProfileName() As String
        Return MediaEngine.ProfileName
    End Function

    ''' <summary>
    ''' Returns the loaded engine's own Settings object to remote callers.
    ''' </summary>
    Public Function GetMediaEngineSettings() As MediaEngineSettings Implements IMediaEngineServer.GetMediaEngineSettings
        Return MediaEngine.Settings
    End Function


    ''' <summary>
    ''' Also reached from ExecuteStopAndClearFallbackListCommand. When called locally,
    ''' OperationContext.Current is Nothing and the history line carries no subscriber name.
    ''' </summary>
    Public Sub ClearFallbackMediaList() Implements IMediaEngineServer.ClearFallbackMediaList
        ' History
        TriggerHistoryItemEvent("Fallback Media List Cleared", OperationContext.Current, LoggingLevelEnum.Detailed)

        ' List edits are marshalled onto the dispatcher thread, the same thread
        ' SetFallbackMediaList uses, so clear and refill never interleave.
        Application.Current.Dispatcher.Invoke(
            Sub()
                _FallbackMediaList.ClearItems()
            End Sub)
    End Sub
#End Region


#Region "Playout Status"

    ''' <summary>
    ''' Returns the current state of the players
    ''' </summary>
    Public Function GetPlayersState() As List(Of MediaPlayerSummaryState) Implements IMediaEngineServer.GetPlayersState
        ' Builds one summary per player, in player order from 1 to Count, reading each player's
        ' state at the moment of the call.
        Dim playersState As New List(Of MediaPlayerSummaryState)

        ' Dereferences MediaEngine directly, so it requires a loaded engine.
        With MediaEngine.MediaPlayers
            ' Process for every player
            For ctr = 1 To .Players.Count
                Dim playerState As New MediaPlayerSummaryState
                playerState.ReadFromPlayer(.Players(ctr))
                playersState.Add(playerState)
            Next
        End With

        Return playersState
    End Function

#End Region

#Region "Fallback Media List"

    ''' <summary>
    ''' The Fallback Media List
    ''' </summary>
    Public Property FallbackMediaList As MediaList
        Get
            ' Remote callers receive this same instance through GetFallbackMediaList.
            Return _FallbackMediaList
        End Get
        Private Set(value As MediaList)
            If _FallbackMediaList Is Nothing OrElse Not _FallbackMediaList.Equals(value) Then
                _FallbackMediaList = value
                NotifyPropertyChanged("FallbackMediaList")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The status of the fallback Media List
    ''' </summary>
    Public Property FallbackListIsRunning As Boolean
        Get

            ' Set True only after a successful cue in StartFallbackListPlayingAsync, and back to
            ' False when a player closes an item with the fallback list's MediaId.
            Return _FallbackListIsRunning
        End Get
        Set(value As Boolean)
            ' Repeated assignments of the same value are ignored, so neither PropertyChanged nor
            ' the subscriber callbacks fire twice.
            If _FallbackListIsRunning.Equals(value) Then
                Return
            End If

            _FallbackListIsRunning = value
            NotifyPropertyChanged("FallbackListIsRunning")

            If _EngineSubscribers Is Nothing Then
                Return
            End If

            Dim fSubs As New List(Of EngineSubscriber)
            ' Uses the same snapshot, opened-channel test and fault collection as the play-log
            ' broadcast, but a success here also refreshes the subscriber's contact time.
            For Each sub1 As EngineSubscriber In New List(Of EngineSubscriber)(_EngineSubscribers)

                Dim subEach As EngineSubscriber = sub1
                Try
                    If subEach.CallbackIComm.State = CommunicationState.Opened Then
                        TriggerHistoryItemEvent(String.Format("Informing subscriber the Fallback media list has started/stopped running '{0}'", subEach.Description), LoggingLevelEnum.Normal)
                        subEach.Subscriber.FallbackMediaListRunningChanged(_FallbackListIsRunning)
                        subEach.HasCommunicated()
                    End If
                Catch teo As TimeoutException
                    fSubs.Add(sub1)
                    BRDebug.ReportError("calling back the FallbackMediaListRunningChanged for a media engine remote subscriber because it timed-out", teo, False)
                Catch ex As Exception
                    fSubs.Add(sub1)
                    BRDebug.ReportError("calling back the FallbackMediaListRunningChanged for a media engine remote subscriber ", ex, False)

                End Try

            Next

            ' Remove faulted subscribers
            RemoveFaultedSubscribers(fSubs)
        End Set
    End Property

    ''' <summary>
    ''' Set the Fallback media list
    ''' </summary>
    ''' <param name="mediaList">The Fallback Media List</param>
    Public Sub SetFallbackMediaList(ByVal mediaList As MediaList) Implements IMediaEngineServer.SetFallbackMediaList
        ' A Nothing list is ignored, so the current fallback contents stay as they were.
        If mediaList Is Nothing Then
            Return
        End If

        ' Remove any Pauses
        mediaList.RemoveAllPauses()

        ' History
        TriggerHistoryItemEvent(String.Format("Fallback Media List Supplied ({0} items)", mediaList.Items.Count), OperationContext.Current, LoggingLevelEnum.Detailed)


        ' Items are copied into the existing list object rather than replacing it, so the MediaId
        ' -99 set in New stays in place for the Closed-action test and the running-player search.
        Application.Current.Dispatcher.Invoke(
            Sub()
                _FallbackMediaList.ClearItems()

                For Each mediaItem In mediaList.Items
                    _FallbackMediaList.AddItem(mediaItem)
                Next

            End Sub)
    End Sub

    ''' <summary>
    ''' Remote entry point running the same logic as StopAndClearFallbackListCommand.
    ''' </summary>
    Public Sub StopAndClearFallbackList() Implements IMediaEngineServer.StopAndClearFallbackList
        BRDebug.EnterMethod()
        ExecuteStopAndClearFallbackListCommand()
        BRDebug.ExitMethod()

    End Sub

    Public Function GetFallbackMediaList() As MediaList Implements IMediaEngineServer.GetFallbackMediaList
        ' Returns the live instance, not a snapshot.
        Return _FallbackMediaList
    End Function

    Public Function GetFallbackListRunningState() As Boolean Implements IMediaEngineServer.GetFallbackListRunningState
        Return FallbackListIsRunning
    End Function

    ''' <summary>
    ''' Starts off the fallback list playing
    ''' </summary>
    ''' <remarks>If already started then this will simply exit</remarks>
    Private Sub StartFallbackListPlaying()
        ' Called from subscriber-collection changes and from player Closed actions. Repeated
        ' triggers within the 200 ms delay collapse into the task that is already pending.
        BRDebug.EnterMethod()

        ' If already started, then exit
        If _StartFallbackPlayingTask IsNot Nothing Then
            If Not _StartFallbackPlayingTask.IsCompleted Then
                BRDebug.ExitMethod("Fallback list task already running")
                Return
            End If
            ' A completed task is dropped so a new attempt can start. Its Boolean result is never
            ' read.
            _StartFallbackPlayingTask = Nothing
        End If

        ' The token is read now, so a later CancelStartFallbackListPlaying, which cancels this
        ' source before replacing it, still reaches this task.
        _StartFallbackPlayingTask = StartFallbackListPlayingAsync(_CancelFallbackListTokenSource.Token)
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Called to stop the Fallback list redy to start
    ''' </summary>
    Private Sub CancelStartFallbackListPlaying()
        ' Called when a subscriber appears. It affects only a start still inside its delay; a list
        ' that is already playing keeps playing.
        BRDebug.EnterMethod()

        If _StartFallbackPlayingTask Is Nothing Then
            BRDebug.ExitMethod("No Fallback task")
            Return
        End If
        If _StartFallbackPlayingTask.IsCompleted Then
            _StartFallbackPlayingTask = Nothing
            BRDebug.ExitMethod("Fallback List Task already completed")
            Return
        End If

        ' Cancel
        _CancelFallbackListTokenSource.Cancel()
        ' Without a fresh source, every later start would see the old cancelled token and exit
        ' immediately.
        _CancelFallbackListTokenSource = New CancellationTokenSource

        BRDebug.ExitMethod("Success")

    End Sub

    ''' <summary>
    ''' Perform the stopping of everything on the fallback
    ''' </summary>
    Private Sub ExecuteStopAndClearFallbackListCommand()
        ' Clears the list first, so any restart attempt triggered by the player closing below
        ' finds the list empty and returns at the FullCount check.
        BRDebug.EnterMethod()

        ' Clear the Fallback list
        ClearFallbackMediaList()

        ' Find any running Fallback media item
        Dim player = _MediaEngine.MediaPlayers.GetPlayerByMediaId(-99, 0, MediaPlayerState.StatusEnum.Running)
        ' Only a player that is Running an item with the fallback list's MediaId is closed; other
        ' players are left alone.
        If player IsNot Nothing Then
            ' Close down the running player
            player.Close(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode)
        End If

        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Decides whether the fallback list may play. Each check exits with False, and True means a
    ''' player was cued and told to play.
    ''' </summary>
    Private Async Function StartFallbackListPlayingAsync(token As CancellationToken) As Task(Of Boolean)
        BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Everything up to the Await runs synchronously inside StartFallbackListPlaying, so a
        ' token cancelled beforehand exits without any delay.
        If token.IsCancellationRequested Then
            BRDebug.ExitMethod2(DebugMode.Normal, "Task Cancelled before start")
            Return False
        End If

        ' Wait just to see if the list is clicked more than once
        Await Task.Delay(200)

        ' The second check catches a subscriber that arrived during the 200 ms wait.
        If token.IsCancellationRequested Then
            BRDebug.ExitMethod2(DebugMode.Normal, "Task Cancelled after delay")
            Return False
        End If

        ' If no media list then exit
        If _FallbackMediaList Is Nothing OrElse _FallbackMediaList.FullCount <= 0 Then
            ' FullCount is tested, not Items.Count, and a count of zero or below means there is
            ' nothing to play.
            BRDebug.ExitMethod2(DebugMode.Normal, "Fallback list is empty")
            Return False
        End If

        ' If no engine then exit
        If _MediaEngine Is Nothing Then
            BRDebug.ExitMethod2(DebugMode.Normal, "No media Engine")
            Return False
        End If

        ' If any subscriber e.g. Script Engine then exit
        If _EngineSubscribers.Count > 0 Then
            ' Checked again after the delay, because a subscriber may have been added without
            ' cancelling, for example if the collection changed while no task was pending.
            BRDebug.ExitMethod2(DebugMode.Normal, "Still has an engine subscriber")
            Return False
        End If

        ' ========================
        ' Get an available player
        ' ========================
        ' Make sure no other players are running
        With _MediaEngine.MediaPlayers
            ' Playback starts only when every player is Stopped. For example, with 4 players and
            ' only 3 stopped, the count 3 is less than 4 and the method exits.
            If .GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Stopped) < .NumberPlayers Then
                ' Some other players are running, exit
                BRDebug.ExitMethod2(DebugMode.Normal, "At least one player still running")
                Return False
            End If
        End With

        ' Get an available player
        Dim playerToCue As MediaPlayerBase = _MediaEngine.MediaPlayers.GetAvailablePlayer(_FallbackMediaList.SummaryMediaItem().ContentType)
        ' The player is chosen by the content type of the list's summary item, so a list whose
        ' type no free player supports never starts.
        If playerToCue Is Nothing Then
            ' No player available
            BRDebug.ExitMethod2(DebugMode.Normal, "No available player")
            Return False
        End If

        ' ================================================
        ' Do the cue list with a clone of the media list
        ' ================================================
        Dim listToCue As New MediaList(_FallbackMediaList, False)

        ' Cue the list
        If playerToCue.CueList(listToCue, Nothing) Then
            ' Play the Fallback List
            FallbackListIsRunning = True
            ' The flag is set before Play, so subscribers are told the fallback list is running
            ' before playback begins.
            playerToCue.Play(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode)
            TriggerHistoryItemEvent(String.Format("Fallback Media List triggered ({0} items)", _FallbackMediaList.Items.Count), LoggingLevelEnum.Normal)

            BRDebug.ExitMethod2(DebugMode.Normal, "List running")
            Return True
        Else
            BRDebug.ExitMethod2(DebugMode.Normal, "Failed to cue list")
            Return False
        End If

    End Function

#End Region

#Region "History"

    ''' <summary>
    ''' Returns a list of un-recieved playlogs or Nothing if media engine not setup/running yet
    ''' </summary>
    Public Function GetPlayLogs(ByVal clearPlayLogCache As Boolean) As List(Of PlayLogItem) Implements IMediaEngineServer.GetPlayLogs
        ' Nothing, rather than an empty list, tells the caller that no engine is loaded yet.
        If _MediaEngine Is Nothing Then
            Return Nothing
        End If

        TriggerHistoryItemEvent("PlayLogs Requested", LoggingLevelEnum.Detailed)

        ' clearPlayLogCache is passed straight to the engine, which owns the cache and decides
        ' what clearing means.
        Return _MediaEngine.GetPlayLogs(clearPlayLogCache)
    End Function

#End Region

End Class

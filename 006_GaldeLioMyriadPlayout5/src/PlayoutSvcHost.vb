Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.MediaStructures
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports GaldeLio.Publishing5
Imports GaldeLio.Common5.ProtocoolCore.CG72


<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True)>
Partial Public Class PlayoutSvcHost
    Implements RemoteMyriadPlayoutService.IPlayoutDuplexSvc
    Implements INotifyPropertyChanged
    Implements RemoteMyriadPlayoutService.IPlayoutSimpleSvc

    'this class implements a service class for Myriad playout.....'

#Region "INotifyPropertyChanged Implementation"

    ''' <summary>
    ''' Raised only through NotifyPropertyChanged. Within this code, the StationId setter is the one
    ''' caller, and it raises it only when the stored id changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The sender is always Me, and the name is passed on unchecked, so callers must give the exact
    ''' property name, as the StationId setter does with "StationId".
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Metrics"


    Private ReadOnly Property MetricsWatcher As ObjectWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property


#End Region

    Private ReadOnly _PlayoutSettings As PlayoutSettings

    Private ReadOnly _MyriadDatabase As MyriadDatabase

    ''' <summary>
    ''' When MultiStationId is zero or more it overrides the stored value both ways. For example,
    ''' with MultiStationId 3 the getter returns 3 whatever _StationId holds, and setting 7 stores 3
    ''' instead. With MultiStationId -1 the plain _StationId is used. PropertyChanged is raised only
    ''' when the stored value really changes.
    ''' </summary>
    Public Property StationId As Integer
        Get
            If MultiStationId >= 0 Then Return MultiStationId
            Return _StationId
        End Get
        Set(value As Integer)
            ' OK, so if we have a MultiSite ID then treat this number as those stations. 
            If MultiStationId >= 0 Then value = MultiStationId
            ' OK, so treat it as a single ID. 
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property

    Private ReadOnly _MediaEngine As MediaEngine

#Region "Events"

    ''' <summary>
    ''' Carries two kinds of log line: this host's own messages, which first pass the logging-level
    ''' filter in TriggerHistoryItemEvent, and items relayed unchanged by
    ''' HandlePlayerHostLogHistoryItemEvent.
    ''' </summary>
    Public Event LogHistoryItemEvent As LogHistoryItemEventEventHandler

    ''' <summary>
    ''' Messages whose required level is numerically above the configured ServiceLoggingLevel go
    ''' only to the debug log and are not raised. Anything at or below it is raised as a
    ''' MyriadPlayoutCoreService log item with an empty second field.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(ByVal details As String, Optional ByVal requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum = MediaEngCoreShared.LoggingLevelEnum.Minor)
        ' OK, so, if the required logging level is higher than our current level, ignore it. 
        If requiredLoggingLevel > _PlayoutSettings.Connections.ServiceLoggingLevel Then
            ___BRDebug.Append("TriggerHistoryItemEvent : " & details, DebugMode.Normal, DebugIndent.None)
            Return
        End If
        ' OK, so trigger the event...
        RaiseEvent LogHistoryItemEvent(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MyriadPlayoutCoreService, "", details))
    End Sub

    ''' <summary>
    ''' Adds who caused the message. It looks up the caller's duplex callback channel among the
    ''' known subscribers and appends "by &lt;description&gt;", or "by a subscriber" when the
    ''' callback is not registered. With no context it falls back to the plain overload, so the text
    ''' gets no suffix.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(ByVal details As String, context As OperationContext,
                                        requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
        ' OK, so work out who fired this event...
        If context Is Nothing Then
            TriggerHistoryItemEvent(details, requiredLoggingLevel)
            Return
        End If
        Dim callback As RemoteMyriadPlayoutService.IPlayoutSvcCallback = context.GetCallbackChannel(Of IPlayoutSvcCallback)()
        Dim subscriber As PlayoutSvcSubscriber = GetSubscriberByCallback(callback)
        TriggerHistoryItemEvent(String.Format("{0} by {1}", details, If(subscriber Is Nothing, "a subscriber", subscriber.Description)), requiredLoggingLevel)
    End Sub

    ''' <summary>
    ''' Relays items from another source straight to LogHistoryItemEvent, without the logging-level
    ''' check applied to this host's own messages.
    ''' </summary>
    Private Sub HandlePlayerHostLogHistoryItemEvent(ByVal item As AppLogItemStruct)
        RaiseEvent LogHistoryItemEvent(item)
    End Sub

#End Region

#Region "Service Implementation"

    ''' <summary>
    ''' Created and opened by StartupNetTcpListener with this instance as the singleton service
    ''' object.
    ''' </summary>
    Private _ServiceHost As ServiceHost
    Private _WebServiceHost As WebServiceHost

    ''' <summary>
    ''' One-shot timer, since AutoReset is False. It is re-armed in its own Elapsed handler after
    ''' each check, so subscriber checks never overlap.
    ''' </summary>
    Private WithEvents _CheckTimer As Timers.Timer

    ''' <summary>
    ''' Given in minutes, so 2.5 is 150 seconds.
    ''' </summary>
    Public Const ClientExpiryTimeoutMins As Single = 2.5F

    Private _ShutDownInProgress As Boolean

    ''' <summary>
    ''' Registered callers. CheckSubscribersAlive removes entries that have gone quiet, and Ping
    ''' keeps an entry alive by recording its last communication.
    ''' </summary>
    Private WithEvents _ServiceSubscribers As New ObservableCollection(Of PlayoutSvcSubscriber)

    Private _CurrentUser As MyriadUser

    Private WithEvents _Qae As QnxtAudioEngine

    Private WithEvents _QaeActiveItems As QaeItems

    Private WithEvents _MyriadLog As MyriadLog

    Private WithEvents _SmartInfoEngine As SmartInfo.SmartInfoEngine

    Private _SendSmartInfoTask As Task
    Private _SendSmartInfoWeatherTask As Task
    Private _SendQaeItemsToSubscribersTask As Task
    Private _SendQaeCurrentItemPositionToSubscribersTask As Task
    Private _SendQaeEventToSubscribersTask As Task

    ''' <summary>
    ''' The Nothing test skips the check if the timer field has been cleared. Restarting only after
    ''' CheckSubscribersAlive returns makes the next check begin 10 seconds after this one ends, not
    ''' on a fixed beat.
    ''' </summary>
    Private Sub _CheckTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _CheckTimer.Elapsed
        ' OK, so check the subscribers to see if any have been deleted...'
        If _CheckTimer IsNot Nothing Then
            CheckSubscribersAlive()
            _CheckTimer.Start()
        End If
    End Sub


    ''' <summary>
    ''' Collects every subscriber whose silence has outlasted SubscriberTimeout and passes them to
    ''' RemoveFaultedSubscribers in one batch. It does nothing when none have expired.
    ''' </summary>
    Private Sub CheckSubscribersAlive()
        Dim deadSubscribers As New List(Of PlayoutSvcSubscriber)
        ' Iterates over a copy, because RemoveFaultedSubscribers or incoming calls can change the
        ' ObservableCollection. Enumerating that collection directly while it changes would throw.
        Dim checkList As List(Of PlayoutSvcSubscriber) = New List(Of PlayoutSvcSubscriber)(_ServiceSubscribers)
        For Each item As PlayoutSvcSubscriber In checkList
            With item
                ' For example, with a 2-minute SubscriberTimeout, a subscriber last heard from 150
                ' seconds ago is past its limit and is collected. One heard 90 seconds ago is
                ' kept.
                If Now > .LastCommunicationTime + _PlayoutSettings.Connections.SubscriberTimeout Then
                    ' OK, so no comms within the subscriber timeout, remove...'
                    deadSubscribers.Add(item)
                End If
            End With
        Next
        ' now remove the unconnected subscribers...'
        If deadSubscribers.Count > 0 Then
            ' OK, so drop these...'
            RemoveFaultedSubscribers(deadSubscribers)
        End If
    End Sub

    ''' <summary>
    ''' Keep-alive call from a duplex client. A known caller has its communication time refreshed,
    ''' which stops CheckSubscribersAlive from dropping it. An unknown caller is only logged. Any
    ''' exception, such as a call with no duplex callback context, is logged to the debug output and
    ''' reported as Failure instead of faulting the channel.
    ''' </summary>
    Public Function Ping() As IPlayoutDuplexSvc.ReturnCodeEnum Implements IPlayoutDuplexSvc.Ping
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        Try
            Dim callback As IPlayoutSvcCallback = OperationContext.Current.GetCallbackChannel(Of IPlayoutSvcCallback)()
            Dim subscriber As PlayoutSvcSubscriber = GetSubscriberByCallback(callback)
            If subscriber IsNot Nothing Then
                subscriber.HasCommunicated()
                TriggerHistoryItemEvent("Ping from " & subscriber.Description, MediaEngCoreShared.LoggingLevelEnum.Verbose)
            Else
                TriggerHistoryItemEvent("Unknown Ping recieved!", MediaEngCoreShared.LoggingLevelEnum.Verbose)
            End If
            ___BRDebug.ExitMethod(DebugMode.Maximum)
            Return IPlayoutDuplexSvc.ReturnCodeEnum.Success
        Catch ex As Exception
            ___BRDebug.Append("Error in incoming Ping request: " & ex.Message, DebugMode.Maximum, DebugIndent.None)
            ___BRDebug.ExitMethod(CType(10, DebugMode), "Failed")
            Return IPlayoutDuplexSvc.ReturnCodeEnum.Failure
        End Try
    End Function

    ''' <summary>
    ''' Returns False without starting anything or creating the check timer when there are no
    ''' settings or neither transport is enabled. Otherwise it starts each enabled listener and
    ''' returns True; the individual listener results are not examined here.
    ''' </summary>
    Public Function StartupListeners(ByVal silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "StartupListeners", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 168)

        If _PlayoutSettings Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "no playout settings object", "StartupListeners", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 171)
            Return False
        End If
        With _PlayoutSettings.Connections

            ' Plain And evaluates both flags. The early exit happens only when both the net.tcp
            ' and HTTP listeners are switched off.
            If Not .ServiceHostNetTcpEnabled And Not .ServiceHostHttpEnabled Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "no listeners enabled", "StartupListeners", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 177)
                Return False
            End If

            If .ServiceHostNetTcpEnabled Then
                StartupNetTcpListener(silentMode)
            End If

            If .ServiceHostHttpEnabled Then
                StartupHTTPListener(silentMode)
            End If
        End With

        ' And set up a timer to delete subscribers that have 'disappeared'...
        ___BRDebug.Append("Creating check timer", DebugMode.Normal, DebugIndent.None)
        ' 10000 ms, so the first subscriber check runs 10 seconds after start-up, and each later
        ' one runs 10 seconds after the previous one finishes.
        _CheckTimer = New Timers.Timer(10000)
        With _CheckTimer
            .AutoReset = False
            .Start()
        End With

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "StartupListeners", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 199)
        Return True
    End Function

#Region "Service Listening - NetTcp"

    ''' <summary>
    ''' Builds a single base address, creates a ServiceHost around this singleton instance, adds
    ''' behaviours and endpoints, then opens it. Each stage has its own Try, and the method returns
    ''' False at the first stage that fails, after reporting the error.
    ''' </summary>
    Private Function StartupNetTcpListener(ByVal silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 205)

        With _PlayoutSettings.Connections

            ' First, get the settings from the config file, then try to listen for incoming connecitons...'
            Dim PtpPortNum As Integer = .ServiceHostNetTcpPort
            ' Now, try and set up the node...'
            Dim baseAddresses(-1) As Uri
            Dim addressString As String = ""
            Try
                addressString = String.Format("net.tcp://{0}:{1}{2}", Dns.GetHostName, ToInvariantString(PtpPortNum), .ServiceBasePath)
                If MultiStationId >= 0 Then
                    addressString &= "/" & ToInvariantString(MultiStationId)
                End If
                ' The array starts empty, with an upper bound of -1. Growing it by one makes
                ' exactly one slot, index 0, which is the address the error message below reads.
                ReDim Preserve baseAddresses(baseAddresses.GetUpperBound(0) + 1)
                baseAddresses(baseAddresses.GetUpperBound(0)) = New Uri(addressString)

            Catch ex As Exception
                ___BRDebug.ReportError(String.Format("creating the base address for the Myriad Playout Service to listen on ('{0}')", addressString), ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to create address", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 222)
                Return False
            End Try

            Try
                ' Passing an existing object to ServiceHost needs InstanceContextMode.Single,
                ' which the class attribute sets. Every client is therefore served by this one
                ' instance, and it shares the subscriber list.
                _ServiceHost = New ServiceHost(Me, baseAddresses)
                _ServiceHost.CloseTimeout = .ServerMessageTimeout
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format("creating the Service Host for the Myriad Playout Service on address '{0}'", baseAddresses(0).ToString), ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to create the service host", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 235)
                Return False
            End Try

            Try
                With _ServiceHost
                    ' Enable metadata publishing.
                    Dim SmB As ServiceMetadataBehavior = .Description.Behaviors.Find(Of ServiceMetadataBehavior)()
                    If SmB Is Nothing Then
                        SmB = New ServiceMetadataBehavior
                        WhereWcfHasIt(Sub() SmB.MetadataExporter.PolicyVersion = PolicyVersion.Policy15)
                        .Description.Behaviors.Add(SmB)
                    Else
                        WhereWcfHasIt(Sub() SmB.MetadataExporter.PolicyVersion = PolicyVersion.Policy15)
                    End If

                    ' As with metadata, an existing debug behaviour is adjusted instead of adding
                    ' a second one, because adding a second behaviour of the same type would fail.
                    ' Either way, exception details go back to clients in faults.
                    Dim U As ServiceDebugBehavior = .Description.Behaviors.Find(Of ServiceDebugBehavior)()
                    If U Is Nothing Then
                        .Description.Behaviors.Add(New ServiceDebugBehavior() With {.IncludeExceptionDetailInFaults = True})
                    Else
                        U.IncludeExceptionDetailInFaults = True
                    End If

                    'Adding MetaData Explorer endpoints (not under Mono, whose net.tcp can't share the port with it)
                    If Type.GetType("Mono.Runtime") Is Nothing Then .AddServiceEndpoint("IMetadataExchange", MetadataExchangeBindings.CreateMexTcpBinding, "mex")

                    'Add Custom endpoint for interaction with our Service'
                    Dim TcpBind As New NetTcpBinding(SecurityMode.None, True)
                    ' The binding has no security and has reliable sessions switched on. Its
                    ' session allows up to 1024 pending channels and ends after 10 minutes of
                    ' inactivity. The session settings are applied through WhereWcfHasIt.
                    Dim SpecialSessionBind As New ReliableSessionBindingElement() With {.MaxPendingChannels = 1024}
                    Dim SessionDetails As OptionalReliableSession
                    SessionDetails = New OptionalReliableSession(SpecialSessionBind) With {.Enabled = True, .InactivityTimeout = System.TimeSpan.FromMinutes(10)}
                    WhereWcfHasIt(Sub() TcpBind.ReliableSession = SessionDetails)
                    ' 5242880 bytes is 5 × 1024 × 1024, so 5 MiB.
                    TcpBind.MaxBufferSize = 5242880
                    ' In buffered transfer mode, WCF rejects a binding whose
                    ' MaxReceivedMessageSize differs from MaxBufferSize, so the two are kept
                    ' equal.
                    TcpBind.MaxReceivedMessageSize = TcpBind.MaxBufferSize
                    TcpBind.SendTimeout = _PlayoutSettings.Connections.ServerMessageTimeout
                    TcpBind.CloseTimeout = _PlayoutSettings.Connections.ServerMessageTimeout
                    ' An empty relative address puts the duplex endpoint at the base address
                    ' itself. The mex endpoint sits under it at "/mex".
                    .AddServiceEndpoint(GetType(IPlayoutDuplexSvc), TcpBind, "")
                    'Open'
                    .Open()
                    ' Logged only once Open has succeeded. If the port cannot be bound, control
                    ' goes to a Catch below instead.
                    TriggerHistoryItemEvent(String.Format("Listening on Port {0}", ToInvariantString(PtpPortNum)), MediaEngCoreShared.LoggingLevelEnum.ListenConnections)
                End With
            Catch ex As System.ServiceModel.CommunicationException
                ' CommunicationException, which covers an address already in use, is handled
                ' before the general case so the log can say it was a communication problem. Both
                ' branches log at ListenConnections level, report the error and return False.
                TriggerHistoryItemEvent(String.Format("Failed to listen due to a communication problem '{0}'", ex.Message), MediaEngCoreShared.LoggingLevelEnum.ListenConnections)
                ___BRDebug.ReportError("opening the Service Host for the Myriad Playout Service Host (communications problem)", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (Comms exception)", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 294)
                Return False
            Catch ex As Exception
                TriggerHistoryItemEvent(String.Format("Failed to listen due to a problem '{0}'", ex.Message), MediaEngCoreShared.LoggingLevelEnum.ListenConnections)
                ___BRDebug.ReportError("opening the Service Host for the Myriad Playout Service Host", ex, silentMode)
                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (General Exception)", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 300)
                Return False
            End Try

        End With
        ' Reached only when every stage succeeded and the host is open.
        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success", "StartupNetTcpListener", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 304)
        Return True
    End Function

#End Region

#End Region

End Class

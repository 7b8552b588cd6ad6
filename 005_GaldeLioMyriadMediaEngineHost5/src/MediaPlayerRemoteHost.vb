Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
Imports System.Threading
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine


''' <summary>
''' Exposes one local media player to remote clients over WCF net.tcp, and pushes that player's
''' events back to subscribed clients through duplex callback channels. StartupListener builds the
''' service host around this same instance, so every remote call reaches the same object and is
''' passed on to _MediaPlayer; ShutdownListener tears the host down and closes each subscriber
''' channel. Clients join through SubscribeToPlayerEvents and are held in PlayerSubscribers, which
''' is changed on the WPF application dispatcher. Each player event handler walks a snapshot of that
''' collection and aborts the channels whose callbacks fail. Single instance mode is what allows a
''' ready-made object to be handed to ServiceHost, and reentrant concurrency lets calls re-enter the
''' host while it is calling out to a client.
''' </summary>
<ServiceBehaviorAttribute(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant)>
Public Class MediaPlayerRemoteHost
    Implements IMediaEngineServerPlayer
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for the given member name; the MediaPlayer setter calls it so that
    ''' bound views refresh when the hosted player is replaced.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Carries log entries to whoever hosts this object. Each entry is tagged with the MediaEngine
    ''' source and the hosted player's reference.
    ''' </summary>
    Public Event LogHistoryItemEvent(item As AppLogItemStruct)

    ''' <summary>
    ''' Filters by logging level before raising LogHistoryItemEvent. A message whose required level
    ''' has a higher enum value than the configured EngineHostSettings.LoggingLevel is written only
    ''' to the debug trace. MediaPlayer must be set once a message passes the filter, because its
    ''' Reference labels the entry.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(details As String, requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
        If requiredLoggingLevel > My.Application.EngineHostSettings.LoggingLevel Then
            ___BRDebug.Append("TriggerHistoryItemEvent : " & details)
            Return
        End If

        RaiseEvent LogHistoryItemEvent(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaEngine, MediaPlayer.Reference.ToInvariantString, details))
    End Sub

    ''' <summary>
    ''' Overload used by the remote operations so that the log line names the calling client. The
    ''' caller is found by matching the current call's callback channel against the subscriber list.
    ''' </summary>
    Private Sub TriggerHistoryItemEvent(details As String, context As OperationContext, requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
        ' OperationContext is Nothing when the code is not running inside a WCF call, so the
        ' message is logged without naming a caller.
        If context Is Nothing Then
            TriggerHistoryItemEvent(details, requiredLoggingLevel)
        Else
            Dim callback As IMediaEngineServerPlayerCallback = context.GetCallbackChannel(Of IMediaEngineServerPlayerCallback)()
            Dim subscriber As PlayerSubscriber = GetSubscriberByCallback(callback)
            ' A caller that has not subscribed, or whose channel is no longer in the list, is
            ' logged generically. For example, "Play requested by a subscriber".
            TriggerHistoryItemEvent($"{details} by {If(subscriber Is Nothing, "a subscriber", subscriber.Description)}", requiredLoggingLevel)
        End If

    End Sub

    ''' <summary>
    ''' Set only while the listener is open; ShutdownListener checks it for Nothing to detect that
    ''' nothing is running.
    ''' </summary>
    Private WithEvents _ServiceHost As ServiceHost

    ''' <summary>
    ''' True only during ShutdownListener, so new subscriptions are turned away with
    ''' EngineShuttingDown while the existing ones are being closed.
    ''' </summary>
    Private _ShutDownInProgress As Boolean

    ''' <summary>
    ''' Opens the WCF listener for this player in three guarded stages: build the address, create
    ''' the host, then configure and open it. Each stage reports its own error (quietly when
    ''' silentMode is set) and returns False, so a True result means the host is open. Requires a
    ''' hosted player, because the player reference forms the last segment of the address.
    ''' </summary>
    Friend Function StartupListener(portNumber As Integer, silentMode As Boolean) As Boolean

        ___BRDebug.EnterMethod2(DebugMode.Normal, $"playerReference:{If(_MediaPlayer Is Nothing, "nothing", _MediaPlayer.Reference)}")

        If _MediaPlayer Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No mediaplayer object")
            Return False
        End If

        ' A single base address is used; the service and metadata endpoints below are both
        ' relative to it.
        Dim baseAddresses(0) As Uri
        Dim baseAddress As String = ""

        Try
            baseAddress = $"net.tcp://{Dns.GetHostName}:{portNumber.ToInvariantString}/MyriadMediaEngine5/{_MediaPlayer.Reference.ToString}"
            baseAddresses(0) = New Uri(baseAddress)

        Catch ex As Exception
            ___BRDebug.ReportError($"creating the base address for Media Engine Player {_MediaPlayer.Reference.ToString} to listen on ('{baseAddress}')", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to build base address")
            Return False
        End Try


        Try
            ' Passing Me makes this object the singleton service instance. This is allowed only
            ' because the class is marked InstanceContextMode.Single.
            _ServiceHost = New ServiceHost(Me, baseAddresses)
            ' The close timeout comes from the same EngineMessageTimeOut setting that the binding
            ' uses for its send and close timeouts.
            _ServiceHost.CloseTimeout = My.Settings.EngineMessageTimeOut

        Catch ex As Exception
            ___BRDebug.ReportError($"creating the Service Host for the Media Engine on address '{baseAddresses(0).ToString}'", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to create Service Host")
            Return False
        End Try

        Try
            ' Check to see if the service host already has a ServiceMetadataBehavior. 
            ' This is required for .NET 4.5 services
            With _ServiceHost
                ' Reuses a metadata behavior if one is already described, and adds one otherwise.
                ' Either way, the metadata policy is set to WS-Policy 1.5.
                Dim smb As ServiceMetadataBehavior = .Description.Behaviors.Find(Of ServiceMetadataBehavior)()

                If (smb Is Nothing) Then
                    ' If not then create new ServiceMetadataBehavior
                    smb = New ServiceMetadataBehavior()
                    smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
                    .Description.Behaviors.Add(smb)
                Else
                    smb.MetadataExporter.PolicyVersion = PolicyVersion.Policy15
                End If

                ' Exception details are always included in faults, so remote clients receive the
                ' server-side error text in any fault they get back.
                Dim debug As ServiceDebugBehavior = .Description.Behaviors.Find(Of ServiceDebugBehavior)()

                If (debug Is Nothing) Then
                    ' If not then create new ServiceDebugBehavior
                    debug = New ServiceDebugBehavior() With {.IncludeExceptionDetailInFaults = True}
                    .Description.Behaviors.Add(debug)
                Else
                    debug.IncludeExceptionDetailInFaults = True
                End If

                '----------------------------------------------------------
                ' Add MEX Endpoint
                '----------------------------------------------------------
                .AddServiceEndpoint(
                    "IMetadataExchange",
                    MetadataExchangeBindings.CreateMexTcpBinding(),
                    "mex")
                '----------------------------------------------------------

                ' END ------------------------------------------------------

                ' '' http://www.codeproject.com/Articles/448529/Underrated-WCF-Feature-Reliable-Sessions
                '-----------------------------------------------------------------------------------------
                Dim netbinding As New NetTcpBinding(SecurityMode.None, True)

                Dim reliableSessionBindingElement As New ReliableSessionBindingElement With {.MaxPendingChannels = 1024}

                Dim reliableSession As New OptionalReliableSession(reliableSessionBindingElement) With {
                    .Enabled = True,
                    .InactivityTimeout = TimeSpan.MaxValue
                }


                ' Application level configuration for tolerating (long-) down time
                ' (Nevermind this if it's a purely service - service interaction)

                netbinding.ReliableSession = reliableSession
                ' Callbacks to subscribers are sent through this binding, so EngineMessageTimeOut
                ' also bounds how long a stalled client can hold up an event handler before a
                ' TimeoutException marks it obsolete.
                netbinding.SendTimeout = My.Settings.EngineMessageTimeOut
                netbinding.CloseTimeout = My.Settings.EngineMessageTimeOut
                '-----------------------------------------------------------------------------------------

                .AddServiceEndpoint(GetType(IMediaEngineServerPlayer), netbinding, "")

                ' Opening binds the port. A port already in use, or any other transport failure,
                ' surfaces as a CommunicationException and is reported separately from other
                ' errors.
                .Open()
            End With

            ' A successful start is logged at FullTrace, so it appears in the history only when
            ' that level is configured.
            TriggerHistoryItemEvent($"Listening on Port {portNumber.ToInvariantString}", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Catch comex As CommunicationException
            ' Failures to listen are logged at SeriousError, so they reach the history at more
            ' configured levels than the trace-level messages do.
            TriggerHistoryItemEvent($"Failed to listen due to a communication problem '{comex.Message}'", MediaEngCoreShared.LoggingLevelEnum.SeriousError)
            ___BRDebug.ReportError("opening the Service Host for the Media Engine Player Host (communications problem)", comex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (Comms exception)")
            Return False
        Catch ex As Exception
            TriggerHistoryItemEvent($"Failed to listen due to a problem '{ex.Message}'", MediaEngCoreShared.LoggingLevelEnum.SeriousError)
            ___BRDebug.ReportError("opening the Service Host for the Media Engine Player Host", ex, silentMode)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to open the Service Host (General Exception)")
            Return False
        End Try

        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return True

    End Function

    ''' <summary>
    ''' Stops the host and then releases every subscriber. It does nothing when no host exists, so
    ''' calling it twice, or before StartupListener, is harmless.
    ''' </summary>
    Friend Sub ShutdownListener()
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"playerReference:{If(_MediaPlayer Is Nothing, "nothing", _MediaPlayer.Reference)}")

        If _ServiceHost Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "not running")
            Return
        End If

        ' Set before anything is torn down, so a SubscribeToPlayerEvents call arriving during
        ' shutdown is refused rather than added to a list that is being emptied.
        _ShutDownInProgress = True

        TriggerHistoryItemEvent($"Shutting down", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Try
            ___BRDebug.Append("Aborting/Closing Player Service Host")
            ' Abort drops the listener at once without waiting for calls in progress. Close is
            ' then called only if the host did not reach the Closed state.
            _ServiceHost.Abort()

            If _ServiceHost.State = CommunicationState.Closed Then
            Else
                _ServiceHost.Close()
            End If

        Catch ex As Exception
            ___BRDebug.ReportError("aborting/closing a remote player service host", ex, True)
        End Try

        ' Cleared even when closing threw, so a later StartupListener builds a fresh host.
        _ServiceHost = Nothing

        If _PlayerSubscribers IsNot Nothing Then

            ' The loop always takes the first entry and removes it, repeating until the count
            ' reaches zero, since a For Each could not remove items from the collection it is
            ' walking.
            Do While _PlayerSubscribers.Count
                Dim playerSubscriber As PlayerSubscriber = _PlayerSubscribers(0)

                TriggerHistoryItemEvent($"Removing subscriber due to engine shutting down '{playerSubscriber.Description}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

                ' The handler is detached first, so closing this channel below cannot re-enter
                ' removal through PlayerSubscriberClosedEventHandler.
                RemoveHandler playerSubscriber.CallbackClosedEvent, AddressOf PlayerSubscriberClosedEventHandler


                Try
                    ___BRDebug.Append("Removing PlayerSubscriber")
                    Dim playerSubscriberCallBackIComm = playerSubscriber.CallbackIComm
                    ' A faulted channel is aborted first, because Close on a faulted WCF object
                    ' throws; any other channel that is not already closed is closed gracefully.
                    If playerSubscriberCallBackIComm.State = CommunicationState.Faulted Then playerSubscriberCallBackIComm.Abort()
                    If playerSubscriberCallBackIComm.State <> CommunicationState.Closed Then playerSubscriberCallBackIComm.Close()
                    playerSubscriberCallBackIComm = Nothing

                Catch ex As Exception
                    ___BRDebug.ReportError("removing a Player Subscriber", ex, True)
                End Try

                ' Runs even if closing the channel threw, so one bad channel cannot stall the
                ' loop.
                _PlayerSubscribers.Remove(playerSubscriber)
            Loop

        End If

        ' Cleared at the end, so subscriptions are accepted again once a new listener is started.
        _ShutDownInProgress = False

        TriggerHistoryItemEvent("Shutdown", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below attach to whichever player is
    ''' assigned, and detach from the previous one on reassignment.
    ''' </summary>
    Private WithEvents _MediaPlayer As MediaPlayerLocal
    ''' <summary>
    ''' The player whose operations and events this host relays. Only the constructor assigns it,
    ''' through the private setter.
    ''' </summary>
    Public Property MediaPlayer As MediaPlayerLocal
        Get
            Return _MediaPlayer
        End Get

        Private Set
            ' Assigning the same player again, judged by Equals, is ignored, so no PropertyChanged
            ' event is raised.
            If _MediaPlayer IsNot Nothing AndAlso _MediaPlayer.Equals(Value) Then Return

            _MediaPlayer = Value

            NotifyPropertyChanged(NameOf(MediaPlayer))
        End Set
    End Property

    ''' <summary>
    ''' Relays the player's item-cued notification to each subscriber. The same pattern is used by
    ''' the other event handlers below: walk a snapshot of the subscriber list, call only the
    ''' callbacks whose channels are Opened, mark each successful call with HasCommunicated, and
    ''' collect the failures for RemoveFaultedSubscribers.
    ''' </summary>
    Private Sub _MediaPlayer_ItemCuedEvent(sender As MediaPlayerLocal, item As MediaPlayerLocal.ItemCuedEventClass) Handles _MediaPlayer.ItemCuedEvent
        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        ' A snapshot is used because subscribers can be added or removed on the dispatcher while
        ' callbacks are still in progress; enumerating the live collection would then throw.
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList
            Dim client As PlayerSubscriber = playerSubscriber

            Try
                ' Channels that are not Opened are skipped silently and are not treated as
                ' obsolete, so a channel that is still opening or closing is left alone.
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append("Sending ItemCuedEvent to " & client.Description)
                    client.Subscriber.ItemCued(item)
                    ' Recording the contact resets the idle timer that CheckSubscribersAlive
                    ' checks against SubscriberTimeOut.
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                ' A timed-out client is treated the same way as one that threw; only the logged
                ' wording differs.
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the ItemCuedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the ItemCuedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try
        Next

        ' Aborts the channels that failed after the loop, not inside it, so every subscriber gets
        ' its call before any cleanup happens.
        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub

    ''' <summary>
    ''' Relays a change of media item. It also clears each client's position throttle, so the first
    ''' position update for the new item is sent immediately.
    ''' </summary>
    Private Sub _MediaPlayer_MediaItemChangedEvent(sender As MediaPlayerBase, newMediaItem As MediaItem) Handles _MediaPlayer.MediaItemChangedEvent

        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList
            Dim client As PlayerSubscriber = playerSubscriber
            client.NextPositionUpdateDueUtc = Nothing

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append("Sending MediaItemChanged to " & client.Description)
                    client.Subscriber.MediaItemChanged(newMediaItem)
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the MediaItemChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the MediaItemChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try
        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub

    ''' <summary>
    ''' Asks every open subscriber whether it wants to handle a pending player action. A single True
    ''' reply marks the event Handled, and the flag is never set back to False. Later subscribers
    ''' are still called, even after one has handled the event.
    ''' </summary>
    Private Sub _MediaPlayer_PreviewActionEvent(sender As MediaPlayerBase, playerEventArgs As MediaPlayerState.PlayerEventArgs) Handles _MediaPlayer.PreviewActionEvent
        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber

            ' Only a position-change preview resets the throttle, so the client sees the new
            ' position on the next position event instead of waiting for its interval.
            If playerEventArgs.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.PositionChange Then
                client.NextPositionUpdateDueUtc = Nothing
            End If

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending PreviewActionEvent '{playerEventArgs.ToString}' to '{client.Description}'")
                    ' The call is synchronous, so the player waits for each client's reply in
                    ' turn. A slow client therefore delays the preview for everyone until
                    ' EngineMessageTimeOut expires.
                    Dim handled As Boolean = client.Subscriber.PreviewAction(playerEventArgs)
                    If handled Then playerEventArgs.Handled = True
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the PreviewActionEvent ({playerEventArgs.Action}) for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the PreviewActionEvent ({playerEventArgs.Action}) for a media engine remote player subscriber ('{playerSubscriber.Description}') ", ex, True)

            End Try
        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub

    ''' <summary>
    ''' Relays a completed player action and resets each client's position throttle, so position
    ''' reports resume at once after the action.
    ''' </summary>
    Private Sub _MediaPlayer_ActionEvent(sender As MediaPlayerBase, playerEventArgs As MediaPlayerState.PlayerEventArgs) Handles _MediaPlayer.ActionEvent
        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber
            client.NextPositionUpdateDueUtc = Nothing

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending ActionEvent '{playerEventArgs.ToString}' to '{client.Description}'")
                    client.Subscriber.Action(playerEventArgs)
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the ActionEvent ({playerEventArgs.Action}) for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the ActionEvent ({playerEventArgs.Action}) for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try

        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub

    ''' <summary>
    ''' Relays the player's current-volume changes, which SetCurrentVolume can also trigger from a
    ''' remote client.
    ''' </summary>
    Private Sub _MediaPlayer_CurrentVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single) Handles _MediaPlayer.CurrentVolumeChangedEvent
        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending CurrentVolumeChanged to '{client.Description}'")
                    client.Subscriber.CurrentVolumeChanged(newVolume)
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the CurrentVolumeChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the CurrentVolumeChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try

        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub


    ''' <summary>
    ''' Relays changes to the player's default volume, using the same failure handling as the other
    ''' relays.
    ''' </summary>
    Private Sub _MediaPlayer_DefaultVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single) Handles _MediaPlayer.DefaultVolumeChangedEvent
        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending DefaultVolumeChanged to '{client.Description}'")
                    client.Subscriber.DefaultVolumeChanged(newVolume)
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the DefaultVolumeChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the DefaultVolumeChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try

        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)
    End Sub

    ''' <summary>
    ''' Used as a non-blocking gate with a count of one: it is taken with a zero timeout, so at most
    ''' one position broadcast runs at a time.
    ''' </summary>
    Private ReadOnly _SendingPositionChanged As New SemaphoreSlim(1)

    ''' <summary>
    ''' A position event that arrives while another broadcast is still running is dropped, not
    ''' queued. This is acceptable because a later event carries newer values anyway.
    ''' </summary>
    Private Sub _MediaPlayer_PositionChangedEvent(sender As MediaPlayerBase, senderState As MediaPlayerState) Handles _MediaPlayer.PositionChangedEvent
        ' The action is required for thread safety as multiple events can be raised for a particular item
        If Not _SendingPositionChanged.Wait(0) Then Return

        Dim obsoleteSubscribers As New List(Of PlayerSubscriber)

        Dim playedTimeActual As TimeSpan
        Dim remainingTimeActual As TimeSpan
        Dim overallPercentPlayedActual As Double

        With senderState
            playedTimeActual = .PlayedTimeActual
            remainingTimeActual = .RemainingTimeActual
            overallPercentPlayedActual = .OverallPercentPlayedActual
        End With

        ' The arguments are built once and shared by all clients, so every subscriber in this pass
        ' receives the same position, remaining time, percentage and levels.
        Dim levelArgs As New PositionLevelChangedEventArgs(playedTimeActual, remainingTimeActual, overallPercentPlayedActual, MediaPlayer.CurrentLevels)

        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber

            ' Each client is throttled separately. A client with no due time, for example right
            ' after an action, always receives the update; otherwise it is skipped until UTC now
            ' passes its due time.
            If client.NextPositionUpdateDueUtc IsNot Nothing AndAlso Not (DateTime.UtcNow > client.NextPositionUpdateDueUtc) Then Continue For 'Not due
            ' The next due time is scheduled before the send, so a failed or skipped send still
            ' moves the client's schedule forward.
            client.SetNextPositionUpdateDue()

            Try
                If client.CallbackIComm.State = CommunicationState.Opened Then
                    If ___BRDebug.DebugMode = DebugMode.Maximum Then ___BRDebug.Append($"Sending PositionChanged ({ levelArgs.ToString }) to '{client.Description}'")
                    client.Subscriber.PositionLevelsChanged(levelArgs)
                    client.HasCommunicated()
                End If

            Catch ex As TimeoutException
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the PositionChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}') because it timed-out", ex, True)

            Catch ex As Exception
                obsoleteSubscribers.Add(playerSubscriber)
                ___BRDebug.ReportError($"calling back the PositionChangedEvent for a media engine remote player subscriber ('{playerSubscriber.Description}')", ex, True)

            End Try

        Next

        RemoveFaultedSubscribers(obsoleteSubscribers)

        ' Released only after the faulted channels have been aborted, so the next position event
        ' cannot start while cleanup is still running.
        _SendingPositionChanged.Release()

    End Sub

    ''' <summary>
    ''' Player errors are not sent to subscribers; they only go to the history log, at SeriousError
    ''' level.
    ''' </summary>
    Private Sub _MediaPlayer_PlayerError(sender As MediaPlayerBase, e As SmoothStream5.AudioPlayer.PlayerErrorEventArgs) Handles _MediaPlayer.PlayerError
        Dim details As String = $"Player Error reported: '{e.Description}' ({e.ErrorCode})"

        TriggerHistoryItemEvent(details, MediaEngCoreShared.LoggingLevelEnum.SeriousError)

    End Sub


#Region "IMediaEngineServerPlayer"

    ''' <summary>
    ''' Each remote operation below logs the request, naming the caller where it can be found, and
    ''' then passes it to the hosted player, returning the player's own result.
    ''' </summary>
    Public Function ClosePlayer(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean Implements IMediaEngineServerPlayer.ClosePlayer

        TriggerHistoryItemEvent("Close requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.Close(actionSource)
    End Function


    ''' <summary>
    ''' AutoDisposeParameters is False so that WCF does not dispose the incoming item and its
    ''' parameters when the call returns; the player may keep using them after cueing.
    ''' </summary>
    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function CueItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueItem

        ' A missing item is refused with False before anything is logged or passed to the player.
        ' The other item operations apply the same check.
        If newMediaItem Is Nothing Then Return False

        TriggerHistoryItemEvent("CueItem requested " & newMediaItem.ToString(), OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.CueItem(newMediaItem, params)
    End Function

    ''' <summary>
    ''' An omitted action source arrives as the enum's default value.
    ''' </summary>
    Public Function ReCue(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.ReCue

        TriggerHistoryItemEvent("ReCue requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.ReCue(actionSource)
    End Function


    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function CueList(mediaList As MediaList, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueList

        TriggerHistoryItemEvent("Cue List requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        ' Hands the player a new MediaList built from the received one, carrying over its
        ' ObserveItemChanges flag, instead of the deserialized instance itself.
        Dim newList As New MediaList(mediaList, mediaList.ObserveItemChanges)

        Return _MediaPlayer.CueList(newList, params)
    End Function


    ''' <summary>
    ''' No result is returned, so a remote caller cannot tell whether the clear took effect.
    ''' </summary>
    Public Sub ListClearItems() Implements IMediaEngineServerPlayer.ListClearItems

        TriggerHistoryItemEvent("List Clear Items requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        _MediaPlayer.ListClearItems()
    End Sub


    Public Function Pause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.Pause

        TriggerHistoryItemEvent("Pause requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.Pause(actionSource)
    End Function


    Public Function Play(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.Play

        TriggerHistoryItemEvent("Play requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.Play(actionSource)
    End Function


    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function PlayItem(newMediaItem As MediaItem, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.PlayItem

        If newMediaItem Is Nothing Then Return False

        TriggerHistoryItemEvent("PlayItem requested " & newMediaItem.ToString(), OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.PlayItem(newMediaItem, params)
    End Function


    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function CueItemSegment(newMediaItem As MediaItem,
                                   segment As MediaTiming,
                                   segmentType As MediaPlayerState.SegmentTypeEnum,
                                   Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.CueItemSegment

        If newMediaItem Is Nothing Then Return False

        TriggerHistoryItemEvent("CueItemSegment requested " & newMediaItem.ToString(), OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.CueItemSegment(newMediaItem, segment, segmentType, params)
    End Function

    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function PlayItemSegment(newMediaItem As MediaItem,
                                    segment As MediaTiming,
                                    segmentType As MediaPlayerState.SegmentTypeEnum,
                                    Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.PlayItemSegment

        If newMediaItem Is Nothing Then Return False

        TriggerHistoryItemEvent("PlayItemSegment requested " & newMediaItem.ToString(), OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.PlayItemSegment(newMediaItem, segment, segmentType, params)
    End Function

    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function SeekItem(newMediaItem As MediaItem, newPosition As TimeSpan, Optional params As MediaPlayerBase.ItemParams = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekItem

        If newMediaItem Is Nothing Then Return False

        TriggerHistoryItemEvent("SeekItem requested " & newMediaItem.ToString(), OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.SeekItem(newMediaItem, newPosition, params)
    End Function


    Public Function SeekActualPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekActualPercent

        TriggerHistoryItemEvent("Seek to actual " & seekPercentage.ToString("0") & "% requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.SeekActualPercent(seekPercentage, actionSource)
    End Function


    Public Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekActualPosition

        TriggerHistoryItemEvent("Seek to actual position " & newPosition.ToString() & " requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.SeekActualPosition(newPosition, actionSource)
    End Function


    Public Function SeekPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekPercent

        TriggerHistoryItemEvent("Seek to " & seekPercentage.ToString("0") & "% requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.SeekPercent(seekPercentage, actionSource)
    End Function


    Public Function SeekPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = Nothing) As Boolean Implements IMediaEngineServerPlayer.SeekPosition

        TriggerHistoryItemEvent("Seek to position " & newPosition.ToString() & " requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.SeekPosition(newPosition, actionSource)
    End Function


    ''' <summary>
    ''' Volume setters are not logged and always report True. The player's resulting
    ''' CurrentVolumeChanged event is what informs the subscribers.
    ''' </summary>
    Public Function SetCurrentVolume(newVolume As Single) As Boolean Implements IMediaEngineServerPlayer.SetCurrentVolume

        _MediaPlayer.CurrentVolume = newVolume

        Return True
    End Function


    Public Function SetDefaultVolume(newVolume As Single) As Boolean Implements IMediaEngineServerPlayer.SetDefaultVolume

        _MediaPlayer.DefaultVolume = newVolume

        Return True
    End Function


    ''' <summary>
    ''' Adds the change, or updates an existing one, as decided by the player's
    ''' AddOrUpdateVolumeChange.
    ''' </summary>
    Public Function AddVolumeChange(change As SmoothStream5.VolumeChange) As Boolean Implements IMediaEngineServerPlayer.AddVolumeChange

        Return _MediaPlayer.AddOrUpdateVolumeChange(change)
    End Function

    Public Function RemoveVolumeChange(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.RemoveVolumeChange

        Return _MediaPlayer.RemoveVolumeChange(changeReference)
    End Function

    ''' <summary>
    ''' Fade and FadeTo both log the request and pass the start time, duration, target volume and
    ''' change reason through to the player unchanged.
    ''' </summary>
    Public Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.Fade

        TriggerHistoryItemEvent("Fade requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.Fade(startTime, duration, notifyVolume, changeReference)
    End Function

    Public Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean Implements IMediaEngineServerPlayer.FadeTo

        TriggerHistoryItemEvent("FadeTo requested", OperationContext.Current, MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        Return _MediaPlayer.FadeTo(startTime, duration, toVolume, changeReference)
    End Function

    ''' <summary>
    ''' The read-only queries skip logging and return the player's own collections to the caller.
    ''' </summary>
    Public Function GetVolumeChangeReferences() As List(Of Integer) Implements IMediaEngineServerPlayer.GetVolumeChangeReferences
        Return _MediaPlayer.GetVolumeChangeReferences
    End Function

    Public Function GetVolumeChanges() As List(Of SmoothStream5.VolumeChange) Implements IMediaEngineServerPlayer.GetVolumeChanges
        Return _MediaPlayer.GetVolumeChanges
    End Function

    ''' <summary>
    ''' AutoDisposeParameters is False so the notification object stays usable by the player after
    ''' the call returns.
    ''' </summary>
    <OperationBehavior(AutoDisposeParameters:=False)>
    Public Function AddPositionNotification(position As SmoothStream5.AudioPlayer.PositionNotification) As Boolean Implements IMediaEngineServerPlayer.AddPositionNotification
        Return _MediaPlayer.AddPositionNotification(position)
    End Function

    Public Function RemovePositionNotification(notifyReference As Long, userData As Long) As Boolean Implements IMediaEngineServerPlayer.RemovePositionNotification
        Return _MediaPlayer.RemovePositionNotification(notifyReference, userData)
    End Function


    ''' <summary>
    ''' Always reports True, whatever the player does with the new preview mode.
    ''' </summary>
    Public Function SetPreviewMode(newPreviewMode As Boolean) As Boolean Implements IMediaEngineServerPlayer.SetPreviewMode

        _MediaPlayer.PreviewMode = newPreviewMode

        Return True
    End Function


    Public Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean Implements IMediaEngineServerPlayer.CompleteActiveLoop
        Return _MediaPlayer.CompleteActiveLoop(jumpToLoopEnd)
    End Function

    ''' <summary>
    ''' Reads the active loop from the player's state object instead of calling a player method.
    ''' </summary>
    Public Function GetActiveLoop() As MediaLoopTiming Implements IMediaEngineServerPlayer.GetActiveLoop
        Return _MediaPlayer.State.ActiveLoop
    End Function

    ''' <summary>
    ''' The auto-property's backing field, _PlayerSubscribers, is what the rest of the class reads
    ''' and changes. Additions and removals go through the application dispatcher so that any
    ''' bindings to this ObservableCollection are updated on the UI thread.
    ''' </summary>
    Public ReadOnly Property PlayerSubscribers As New ObservableCollection(Of PlayerSubscriber)

    ''' <summary>
    ''' Registers the calling client's callback channel for player events. A client that subscribes
    ''' again under the same connection reference replaces its old entry. A second subscription on
    ''' the same channel is refused with AlreadySubscribed, and errors are returned as codes, never
    ''' thrown.
    ''' </summary>
    Public Function SubscribeToPlayerEvents(subscriberDescription As String, yourConnectionReference As String, options As IMediaEngineServerPlayer.PlayerSubscriptionOptions) As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.SubscribeToPlayerEvents

        If _ShutDownInProgress Then Return IMediaEngineServer.ReturnCodeEnum.EngineShuttingDown

        ' A missing options object is replaced with default options, so Options is never Nothing
        ' on a stored subscriber.
        If options Is Nothing Then options = New IMediaEngineServerPlayer.PlayerSubscriptionOptions

        Try

            ' The subscriber is built from the current call's context, which is how its callback
            ' channel is captured.
            Dim newSubscriber As New PlayerSubscriber(subscriberDescription, yourConnectionReference, OperationContext.Current)

            Dim oldSubscriber As PlayerSubscriber = (From p In _PlayerSubscribers
                                                     Where p.ConnectionReference = yourConnectionReference).FirstOrDefault

            ' This covers a client that reconnects on a new channel but keeps its connection
            ' reference: the stale entry is removed before the new one is added.
            If oldSubscriber IsNot Nothing Then
                TriggerHistoryItemEvent($"Removing old subscription for '{oldSubscriber.Description}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)
                RemoveSubscriberByCallback(oldSubscriber.CallbackIComm)
            End If

            ' Channels are compared by reference, so only the very same channel counts as already
            ' subscribed.
            If (From p In _PlayerSubscribers
                Where p.CallbackIComm Is newSubscriber.CallbackIComm).Count > 0 Then
                TriggerHistoryItemEvent($"Ignoring re-subscription for '{newSubscriber.Description}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)
                Return IMediaEngineServer.ReturnCodeEnum.AlreadySubscribed
            End If

            newSubscriber.Options = options

            ' Marked as heard from straight away, so CheckSubscribersAlive does not drop the
            ' subscriber before it first pings.
            newSubscriber.HasCommunicated()

            Try
                ' Dispatcher.Invoke is synchronous, so by the time Success is returned the
                ' subscriber is in the list and its closed-channel handler is attached.
                Application.Current.Dispatcher.Invoke(
                Sub()
                    TriggerHistoryItemEvent($"Added subscription for '{newSubscriber.Description}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)
                    _PlayerSubscribers.Add(newSubscriber)
                    AddHandler newSubscriber.CallbackClosedEvent, AddressOf PlayerSubscriberClosedEventHandler
                End Sub)

                Return IMediaEngineServer.ReturnCodeEnum.Success

            Catch ex As Exception
                ' A dispatcher failure, such as when no WPF application is running, is reported as
                ' FailedToBestowSubscription rather than UnknownError.
                Return IMediaEngineServer.ReturnCodeEnum.FailedToBestowSubscription
            End Try

        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.UnknownError
        End Try

    End Function

    ''' <summary>
    ''' Removes the calling client's own subscription, found through the callback channel of the
    ''' current call.
    ''' </summary>
    Public Function UnSubscribeFromPlayerEvents() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.UnSubscribeFromPlayerEvents
        Try
            Dim callback As IMediaEngineServerPlayerCallback = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerPlayerCallback)()

            Dim subscriber As PlayerSubscriber = GetSubscriberByCallback(callback)

            TriggerHistoryItemEvent($"Removing subscription for '{If(subscriber Is Nothing, "unknown", subscriber.Description)}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

            ' Returns NoSuchSubscriber when this channel was never subscribed or has already been
            ' removed.
            Return RemoveSubscriberByCallback(callback)
        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.UnknownError
        End Try

    End Function

    ''' <summary>
    ''' Finds the subscriber by reference identity between its stored channel and the given callback
    ''' proxy. Returns Nothing for a Nothing callback or when nothing matches.
    ''' </summary>
    Private Function GetSubscriberByCallback(callback As IMediaEngineServerPlayerCallback) As PlayerSubscriber
        If callback Is Nothing Then Return Nothing

        Return (From p In _PlayerSubscribers
                Where p.CallbackIComm Is callback).FirstOrDefault
    End Function

    ''' <summary>
    ''' Removes the subscriber that owns the given channel, detaching its closed handler on the
    ''' dispatcher. The channel itself is not closed here.
    ''' </summary>
    Private Function RemoveSubscriberByCallback(playercallback As IMediaEngineServerPlayerCallback) As IMediaEngineServer.ReturnCodeEnum

        ' A Nothing channel is reported as UnknownError, not NoSuchSubscriber.
        If playercallback Is Nothing Then Return IMediaEngineServer.ReturnCodeEnum.UnknownError

        Try
            Dim subscriber As PlayerSubscriber = (From p In _PlayerSubscribers
                                                  Where p.CallbackIComm Is playercallback).FirstOrDefault

            If subscriber Is Nothing Then Return IMediaEngineServer.ReturnCodeEnum.NoSuchSubscriber

            Try
                ' The handler is removed and the entry dropped within one dispatcher call, so the
                ' pair cannot be left half-done by another UI-thread change.
                Application.Current.Dispatcher.Invoke(
                Sub()
                    RemoveHandler subscriber.CallbackClosedEvent, AddressOf PlayerSubscriberClosedEventHandler
                    _PlayerSubscribers.Remove(subscriber)
                End Sub)

                Return IMediaEngineServer.ReturnCodeEnum.Success

            Catch ex As Exception
                Return IMediaEngineServer.ReturnCodeEnum.FailedToBestowSubscription
            End Try

        Catch ex As Exception
            Return IMediaEngineServer.ReturnCodeEnum.UnknownError
        End Try

    End Function

    ''' <summary>
    ''' Raised when a subscriber's callback channel closes; the sender is that channel, which is
    ''' matched back to its subscriber entry and removed.
    ''' </summary>
    Private Sub PlayerSubscriberClosedEventHandler(sender As Object, e As EventArgs)
        Dim callback As IMediaEngineServerPlayerCallback = CType(sender, IMediaEngineServerPlayerCallback)
        Dim subscriber As PlayerSubscriber = GetSubscriberByCallback(callback)

        TriggerHistoryItemEvent($"Removing subscription due to connection closed '{If(subscriber Is Nothing, "unknown", subscriber.Description)}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)

        RemoveSubscriberByCallback(callback)
    End Sub


    ''' <summary>
    ''' Keep-alive call from a client. A known subscriber has its last contact refreshed; a ping
    ''' from an unknown channel is logged but still answered with Success.
    ''' </summary>
    Public Function Ping() As IMediaEngineServer.ReturnCodeEnum Implements IMediaEngineServerPlayer.Ping

        Try
            Dim callback As IMediaEngineServerPlayerCallback = OperationContext.Current.GetCallbackChannel(Of IMediaEngineServerPlayerCallback)()
            Dim subscriber As PlayerSubscriber = GetSubscriberByCallback(callback)

            If subscriber IsNot Nothing Then

                subscriber.HasCommunicated()

            Else

                TriggerHistoryItemEvent("Unknown Ping recieved!", MediaEngCoreShared.LoggingLevelEnum.FullTrace)
            End If

            Return IMediaEngineServer.ReturnCodeEnum.Success

        Catch ex As Exception
            TriggerHistoryItemEvent($"error while recieving a Ping '{ex.Message}'", MediaEngCoreShared.LoggingLevelEnum.FullTrace)
            ___BRDebug.Append("MediaPlayerRemoteHost:Error in incoming Ping request: " & ex.Message)
            Return IMediaEngineServer.ReturnCodeEnum.PingError
        End Try

    End Function

    ''' <summary>
    ''' Meant to be called periodically: any subscriber that has not been heard from within
    ''' SubscriberTimeOut has its channel aborted.
    ''' </summary>
    Public Sub CheckSubscribersAlive()
        Dim faultedSubscriber As New List(Of PlayerSubscriber)
        Dim subscribers As New List(Of PlayerSubscriber)(_PlayerSubscribers)

        For Each playerSubscriber In subscribers.ToList

            Dim client As PlayerSubscriber = playerSubscriber
            ' For example, with SubscriberTimeOut at 30 seconds and the last contact at 12:00:00,
            ' a check at 12:00:31 marks the subscriber faulted, while one at 12:00:20 keeps it.
            If Now > client.LastCommunicationTime + My.Settings.SubscriberTimeOut Then faultedSubscriber.Add(playerSubscriber)
        Next

        RemoveFaultedSubscribers(faultedSubscriber)
    End Sub

    ''' <summary>
    ''' Aborts each listed subscriber's channel but does not change _PlayerSubscribers itself. In
    ''' this class, entries leave the list through RemoveSubscriberByCallback, which
    ''' PlayerSubscriberClosedEventHandler calls when CallbackClosedEvent is raised.
    ''' </summary>
    Private Sub RemoveFaultedSubscribers(faultedSubscribers As List(Of PlayerSubscriber))
        ' A Nothing or empty list is normal, since most passes have no failures.
        If faultedSubscribers Is Nothing OrElse faultedSubscribers.Count = 0 Then Return

        For Each faultedSubscriber In faultedSubscribers
            Try
                Dim proxy As ICommunicationObject = faultedSubscriber.CallbackIComm
                ' Abort ends the channel immediately; errors from Abort or the following Close are
                ' ignored so that the remaining channels are still processed.
                proxy.Abort()
                proxy.Close()
            Catch ex As Exception
                'Do nothing
            End Try
        Next

    End Sub


#End Region

    ''' <summary>
    ''' Hidden so that a host can only be created around a player.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A player that is Nothing or has reference 0 is not assigned, and StartupListener then
    ''' returns False. The assignment converts the player to MediaPlayerLocal, so the argument must
    ''' be of that type.
    ''' </summary>
    Friend Sub New(player As MediaPlayerBase)
        If player IsNot Nothing AndAlso Not player.Reference = 0 Then MediaPlayer = player
    End Sub

End Class

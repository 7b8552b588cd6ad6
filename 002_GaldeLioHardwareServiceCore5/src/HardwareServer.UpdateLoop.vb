Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports GaldeLio.Common5.Metrics

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region "Private Data"

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Body of the background poll thread that StartServer starts. On each pass it holds mMutex
    ''' while it updates the hardware and pushes the resulting events to clients, records counts of
    ''' input-line changes as a metric, sleeps for mLatency and roughly every ten seconds checks
    ''' whether clients have expired. It loops until mbActive is cleared, then sets mStoppedEvent,
    ''' which StopServer waits on.
    ''' </summary>
    Private Sub UpdateThread()
        ___BRDebug.EnterMethod(DebugMode.Maximum)
        ' Declared outside the loop so that the list from the last pass can still be cleared after
        ' the loop exits.
        Dim events As List(Of HardwareEvent) = Nothing
        ' Latch that lets CheckClientsAlive run only once during a second whose value is a
        ' multiple of ten, even though the loop may pass through that second many times.
        Dim checkedClients As Boolean
        Dim eventMetrics As New System.Collections.Generic.Dictionary(Of String, Double)
        Dim setCount, clearCount As Double

        While mbActive
            Try
                ' Held across both the hardware update and the client notification so that virtual
                ' network devices, which StartServer gives this same mutex, cannot interleave with
                ' a poll pass.
                mMutex.WaitOne()

                ' mbActive is checked again after the wait because StopServer may have cleared it
                ' while this thread was blocked on the mutex.
                If mbActive Then
                    events = UpdateHardware()
                End If

                If mbActive Then
                    UpdateClients(events)
                End If
                mMutex.ReleaseMutex()

                If (Not (events.Count = 0)) Then

                    ' The dictionary and the counters are reused from pass to pass, so they are
                    ' reset before each count.
                    eventMetrics.Clear()
                    setCount = 0
                    clearCount = 0
                    ' Only input-line transitions between Set and Clear are counted; output events
                    ' and other state pairs are ignored. Example: input events Clear to Set, Set
                    ' to Clear and Clear to Set give setCount 2, clearCount 1 and totalCount 3.
                    For Each ev As HardwareEvent In events
                        If (ev.LineType = HardwareLineTypeEnum.Input) Then
                            If (ev.NewState = HardwareLineStateEnum.Set AndAlso ev.PreviousState = HardwareLineStateEnum.Clear) Then
                                setCount += 1
                            ElseIf (ev.NewState = HardwareLineStateEnum.Clear AndAlso ev.PreviousState = HardwareLineStateEnum.Set) Then
                                clearCount += 1
                            End If
                        End If
                    Next
                    eventMetrics.Add("setCount", setCount)
                    eventMetrics.Add("clearCount", clearCount)
                    eventMetrics.Add("totalCount", setCount + clearCount)

                    ' One InputLinesChanged event is sent per pass that returned events, even when
                    ' both counts are zero because all the events were output changes.
                    MetricsWatcher.TrackEvent("InputLinesChanged", Nothing, eventMetrics)

                End If

                If mbActive Then
                    ' The sleep is skipped once stopping has begun, so the loop ends promptly.
                    System.Threading.Thread.Sleep(mLatency)
                End If
                ' check for clients that have gone without signing out
                If (Now.Second Mod 10 = 0) Then
                    ' Example: with a 100 ms latency the loop passes through second 30 about ten
                    ' times. Only the first of those passes calls CheckClientsAlive, and the latch
                    ' re-arms at second 31.
                    If (Not checkedClients) Then
                        CheckClientsAlive()
                        checkedClients = True
                    End If
                Else
                    checkedClients = False
                End If
            Catch ex As Exception
                ' The exception is logged and the loop keeps running, so a single failing pass
                ' does not end polling.
                ___BRDebug.Append("Error in UpdateThread: " & ex.Message)
            End Try
        End While

        If events IsNot Nothing Then events.Clear()
        ' Releases StopServer, which blocks on this event after clearing mbActive.
        mStoppedEvent.Set()
        ___BRDebug.ExitMethod(DebugMode.Maximum)
    End Sub

    ' sets outputs and reads inputs
    Private Function UpdateHardware() As List(Of HardwareEvent)
        ' Makes two passes over the enabled, valid devices. The first reads inputs and feeds their
        ' events to the patch bay. The second writes outputs, including lines the patch bay
        ' changed, and collects the events that result. Only the second pass's events are
        ' returned; the first pass's events are discarded once patching is done.
        Dim hwEvents As New List(Of HardwareEvent)
        Dim allowJitter As Boolean

        Try
            ' The flash phase comes from the clock's millisecond: on for 0 to 249 and 500 to 750,
            ' off otherwise, which gives about two flash cycles a second without a timer. Example:
            ' at 600 ms allowJitter is True, and at 300 ms it is False.
            Dim n As Integer = Now.Millisecond
            If (n < 250 OrElse (n >= 500 AndAlso n <= 750)) Then
                allowJitter = True
            Else
                allowJitter = False
            End If

            For Each dev As DeviceBase In mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled AndAlso d.Type <> HardwareDeviceTypeEnum.Invalid)
                If Not mbActive Then Exit For
                'flash allowing for jitter
                dev.FlashingNowOn = allowJitter
                ' Only the types with ReadInputs here read their inputs. BrSwitcher, AeqReceiveGpo
                ' and AeqSendGpi read nothing, but their pending events are still collected after
                ' the Select.
                Select Case dev.Type
                    Case HardwareDeviceTypeEnum.RS232
                        dev.ReadInputs()
                    Case HardwareDeviceTypeEnum.Joystick
                        dev.ReadInputs()
                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                        If mDaqEnabled Then
                            dev.ReadInputs()
                        Else
                            ' When mDaqEnabled was False at start, DAQ devices are skipped
                            ' entirely, including the collection of their events.
                            Continue For
                        End If
                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        dev.ReadInputs()
                    Case HardwareDeviceTypeEnum.KMTronic
                        dev.ReadInputs()
                    Case HardwareDeviceTypeEnum.BrSwitcher
                    Case HardwareDeviceTypeEnum.AeqReceiveGpo
                    Case HardwareDeviceTypeEnum.AeqSendGpi
                End Select
                hwEvents.AddRange(dev.GetEvents)
            Next

            If hwEvents.Count > 0 Then
                ' Patching happens before the output pass so that lines driven by changed inputs
                ' are written to hardware in the same pass.
                DoPatchBay(hwEvents)
            End If
            ' The input events are dropped here, so clients only see the events produced by
            ' writing outputs.
            hwEvents.Clear()

            For Each dev As DeviceBase In mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled AndAlso d.Type <> HardwareDeviceTypeEnum.Invalid)
                If Not mbActive Then Exit For
                dev.WriteOutputs()
                hwEvents.AddRange(dev.GetEvents)
                ' reset line states so that the lines will still respond after changes made from front panel
                dev.ResetInputLineStates()
                ' Both resets run after GetEvents so that events from this pass are collected
                ' before the line states are cleared.
                dev.ResetOutputLineStates()
            Next
        Catch ex As Exception
            ' After an exception the events gathered so far are still returned, so a partial pass
            ' still reaches clients.
            ___BRDebug.Append("Error updating hardware: " & ex.Message, DebugMode.Maximum)
        End Try
        Return hwEvents
    End Function

    ''' <summary>
    ''' Follows each patch bay link from an event's device and line to a linked target line, copying
    ''' the pulse end and the new state. Each time ChangeLineState returns True, a new event is
    ''' recorded, and those new events are fed back recursively so that chains of links propagate.
    ''' Recursion ends when a pass adds no events, because the guard rejects an empty list. A
    ''' one-way link fires only from side 1 to side 2; a two-way link fires in whichever direction
    ''' matches the event.
    ''' </summary>
    Private Sub DoPatchBay(ByVal newEvents As List(Of HardwareEvent))
        Dim events2 As List(Of HardwareEvent)
        If (mPatchBay IsNot Nothing AndAlso mPatchBay.Links.Count <> 0 AndAlso newEvents IsNot Nothing AndAlso newEvents.Count <> 0) Then
            events2 = New List(Of HardwareEvent)
            For Each link As PatchBayLink In mPatchBay.Links
                For Each evn As HardwareEvent In newEvents
                    If link.Direction = PatchBayLink.DirectionEnum.OneWay Then
                        ' The event is matched to side 1 of the link by its service device index
                        ' and device line index.
                        If link.Device1Reference = evn.ServiceDeviceIndex AndAlso link.Line1Reference = evn.DeviceLineIndex Then
                            ' Devices are looked up by DeviceReference among all configured
                            ' devices, not only the enabled ones.
                            Dim outDev As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault
                            Dim inDev As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault
                            If outDev IsNot Nothing AndAlso inDev IsNot Nothing Then
                                Dim lineOutput As Line = outDev.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault
                                Dim lineInput As Line = inDev.Lines.Where(Function(l) l.LineIndex = link.Line1Reference).FirstOrDefault
                                If lineOutput IsNot Nothing AndAlso lineInput IsNot Nothing Then
                                    ' The target copies the source line's pulse end, so a patched
                                    ' pulse ends when the source pulse ends.
                                    lineOutput.PulseEnd = lineInput.PulseEnd
                                    If outDev.ChangeLineState(lineOutput, evn.IsOn, evn.NewState) Then
                                        Dim logEntry As String =
                                            String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", inDev.Description, lineInput.Description, outDev.Description, lineOutput.Description)
                                        ___BRDebug.Append(logEntry)
                                        events2.Add(New HardwareEvent(outDev, lineOutput, mServerInfo))
                                    End If
                                End If
                            End If
                        End If
                    ElseIf link.Direction = PatchBayLink.DirectionEnum.TwoWay Then
                        ' Two-way link, forward direction: an event on side 1 drives the line on
                        ' side 2.
                        If link.Device1Reference = evn.ServiceDeviceIndex AndAlso link.Line1Reference = evn.DeviceLineIndex Then
                            Dim dev1 As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault
                            Dim dev2 As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault
                            If dev1 IsNot Nothing AndAlso dev2 IsNot Nothing Then
                                Dim line1 As Line = dev1.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault
                                Dim line2 As Line = dev2.Lines.Where(Function(l) l.LineIndex = link.Line1Reference).FirstOrDefault
                                If line1 IsNot Nothing AndAlso line2 IsNot Nothing Then
                                    line1.PulseEnd = line2.PulseEnd
                                    If dev1.ChangeLineState(line1, evn.IsOn, evn.NewState) Then
                                        Dim logEntry As String =
                                            String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", dev2.Description, line2.Description, dev1.Description, line1.Description)
                                        ___BRDebug.Append(logEntry)
                                        events2.Add(New HardwareEvent(dev1, line1, mServerInfo))
                                    End If
                                End If
                            End If
                        ElseIf link.Device2Reference = evn.ServiceDeviceIndex AndAlso link.Line2Reference = evn.DeviceLineIndex Then
                            ' Two-way link, reverse direction: an event on side 2 drives the side
                            ' 1 line. Here dev1 and line1 are the target.
                            Dim dev1 As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault
                            Dim dev2 As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault
                            If dev1 IsNot Nothing AndAlso dev2 IsNot Nothing Then
                                Dim line1 As Line = dev1.Lines.Where(Function(l) l.LineIndex = link.Line1Reference).FirstOrDefault
                                Dim line2 As Line = dev2.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault
                                If line1 IsNot Nothing AndAlso line2 IsNot Nothing Then
                                    line1.PulseEnd = line2.PulseEnd
                                    If dev1.ChangeLineState(line1, evn.IsOn, evn.NewState) Then
                                        Dim logEntry As String =
                                            String.Format("Patching ""{0}"" line {1} to ""{2}"" line {3}", dev2.Description, line2.Description, dev1.Description, line1.Description)
                                        ___BRDebug.Append(logEntry)
                                        events2.Add(New HardwareEvent(dev1, line1, mServerInfo))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' Now the new events need to be applied to the patch bay (recursively).
            DoPatchBay(events2)
        End If
    End Sub

    ''' <summary>
    ''' Adds to the per-client log and keeps only its 200 newest entries. The list is re-sorted
    ''' newest first, trimmed and replaces the client's list. Example: with 200 entries held, adding
    ''' one leaves the 200 most recent.
    ''' </summary>
    Private Sub AddClientLogEntry(ByRef client As ClientConnectionInfo, ByVal entryType As HardwareServerLogEntry.LogEntryTypeEnum,
                                  ByVal devName As String, ByVal lineName As String, ByVal lineState As HardwareLineStateEnum,
                                  ByVal PulseDuration As TimeSpan)
        Dim newEntry As New HardwareServerLogEntry With {
            .Type = entryType,
            .Timestamp = Now,
            .DeviceName = devName,
            .LineName = lineName,
            .LineState = lineState,
            .PulseDuration = PulseDuration}
        client.LogEvents.Add(newEntry)
        Dim newList As List(Of HardwareServerLogEntry) = (From c As HardwareServerLogEntry In client.LogEvents
                                                          Order By c.Timestamp Descending Take 200).ToList
        client.LogEvents = newList
    End Sub

    ''' <summary>
    ''' Same trimming as the per-client log, applied to the server-wide LogEvents; each entry also
    ''' records the client it concerns.
    ''' </summary>
    Private Sub AddServerLogEntry(ByRef client As ClientConnectionInfo, ByVal entryType As HardwareServerLogEntry.LogEntryTypeEnum,
                                  ByVal devName As String, ByVal lineName As String, ByVal lineState As HardwareLineStateEnum,
                                  ByVal PulseDuration As TimeSpan)
        Dim newEntry As New HardwareServerLogEntry With {
            .Type = entryType,
            .Timestamp = Now,
            .DeviceName = devName,
            .LineName = lineName,
            .LineState = lineState,
            .PulseDuration = PulseDuration,
            .Client = client}
        LogEvents.Add(newEntry)
        Dim newList As List(Of HardwareServerLogEntry) = (From c As HardwareServerLogEntry In LogEvents
                                                          Order By c.Timestamp Descending Take 200).ToList
        LogEvents = newList
    End Sub

    ''' <summary>
    ''' Delivers one pass's events to every registered client through its callback. Monitoring
    ''' subscribers receive all events; other clients receive only editable ones. A client whose
    ''' callback throws is added once to mBadClients and is dropped by the next CheckClientsAlive.
    ''' </summary>
    Private Sub UpdateClients(ByRef events As List(Of HardwareEvent))
        If events IsNot Nothing AndAlso events.FirstOrDefault IsNot Nothing Then
            Try
                Dim clientEvents As List(Of HardwareEvent)
                ' A copy of the incoming list, so each client's filter runs over the same
                ' snapshot.
                Dim allClientEvents As New List(Of HardwareEvent)(events)
                For index As Integer = 0 To mClients.Count - 1
                    If mClients(index).SubscribesToMonitoring Then
                        clientEvents = allClientEvents
                    Else
                        ' Example: with three events of which one is editable, a client that does
                        ' not subscribe to monitoring is sent one event.
                        clientEvents = (From ev In allClientEvents Where ev.IsEditable).ToList
                    End If

                    If clientEvents.FirstOrDefault IsNot Nothing Then
                        Try
                            Dim msg As String = "Sending " & clientEvents.Count & " events to " & mClients(index).IPEndpoint.Address.ToString & ":" & mClients(index).IPEndpoint.Port.ToString & " ClientKey:" & mClients(index).ClientIdKey
                            ___BRDebug.Append(msg, DebugMode.Maximum)
                            mClients(index).Callback.HardwareEvents(mClients(index).ClientIdKey, clientEvents)
                            ' A successful delivery refreshes the time that CheckClientsAlive
                            ' compares against ClientExpiryTimeoutMins.
                            mClients(index).LastCommunicationTime = System.DateTime.Now
                            msg = "Sent events OK"
                            ___BRDebug.Append(msg, DebugMode.Maximum)
                        Catch ex As Exception
                            Dim msg As String = "Error sending events to " & mClients(index).IPEndpoint.Address.ToString & " : " & ex.Message
                            ___BRDebug.Append(msg, DebugMode.Maximum)
                            RaiseEvent ClientCommunicationError(Me, New HardwareRequestEventArgs(mClients(index).IPEndpoint, mClients(index).ClientHandle, ex.Message))
                            ' disregard client
                            Dim foundClient As Boolean = False
                            ' Prevents duplicates when the same client fails on several passes
                            ' before the next expiry check.
                            For Each c As ClientConnectionInfo In mBadClients
                                If c.Equals(mClients(index)) Then
                                    foundClient = True
                                    Exit For
                                End If
                            Next
                            If Not foundClient Then
                                mBadClients.Add(mClients(index))
                            End If
                        End Try
                    End If
                Next
            Catch ex As Exception
                Dim msg As String = "Error updating clients: " & ex.Message & ":" & ex.StackTrace
                ___BRDebug.Append(msg, DebugMode.Maximum)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Called by StartServer after the configuration is read and before devices are opened, so DAQ
    ''' devices are prepared from the configured list first.
    ''' </summary>
    Private Sub InitialiseDAQDevices()
        ___BRDebug.EnterMethod()

        If (DaqTester.IsDaqAvailable) Then
            Dim msg As String = "Advantech DAQNavi is available"
            ___BRDebug.Append(msg)
            System.Diagnostics.Debug.Print(msg)

            DaqNaviDevices.InitialiseDevices(mConfig.Devices.ToArray)
        Else
            Dim msg As String = "Advantech DAQNavi is not available"
            ___BRDebug.Append(msg)
            System.Diagnostics.Debug.Print(msg)
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub TerminateDAQDevices()
        ___BRDebug.EnterMethod()
        ' Uses mDaqEnabled captured at start instead of testing availability again, matching
        ' whether the DAQ devices were initialised.
        If mDaqEnabled Then
            DaqNaviDevices.TerminateDevices()
        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Stops the service in a fixed order: ends the poll thread and waits for it, terminates DAQ,
    ''' closes every configured device whether enabled or not, disposes the mutex, tells each client
    ''' the service is terminating, clears the client list, closes the host and closes the switcher
    ''' library. A throw outside the per-device and per-client handlers returns False and skips the
    ''' later steps.
    ''' </summary>
    Public Function StopServer() As Boolean
        ___BRDebug.EnterMethod()
        Dim result As Boolean
        Try
            mbActive = False
            ' Blocks until UpdateThread finishes its current pass, so devices are not closed while
            ' they are being polled.
            mStoppedEvent.WaitOne()
            Dim logEntry As String = "Terminating DAQ Devices"
            ___BRDebug.Append(logEntry)
            TerminateDAQDevices()

            logEntry = "Closing Devices"
            ___BRDebug.Append(logEntry)
            For Each dev As DeviceBase In mConfig.Devices.Where(Function(d) d IsNot Nothing)
                Try
                    dev.Close()
                Catch ex As Exception
                    ___BRDebug.Append("Error closing device " & dev.Description & " : " & ex.Message)
                End Try
            Next

            ' Disposed only after the poll thread has stopped, because that thread waits on this
            ' mutex.
            mMutex.Dispose()

            ' inform clients
            logEntry = "Informing clients of service termination"
            ___BRDebug.Append(logEntry)
            For Each client As ClientConnectionInfo In mClients
                Try
                    ' Each client is told separately, so one unreachable client does not stop the
                    ' others from being informed.
                    client.Callback.ServiceTerminating()
                Catch ex As Exception
                    logEntry = "Error informing client of termination: " & ex.Message
                    ___BRDebug.Append(logEntry)
                End Try
            Next
            mClients.Clear()

            logEntry = "Closing service..."
            ___BRDebug.Append(logEntry)
            mServiceHost.Close()

            SwitcherApi.CloseLibrary()
            result = True
        Catch ex As Exception
            Dim logEntry As String = "Error stopping server: " & ex.Message & ", StackTrace: " & ex.StackTrace
            ___BRDebug.Append(logEntry)
            result = False
        End Try
        ___BRDebug.ExitMethod()
        Return result
    End Function

    ''' <summary>
    ''' Drops clients whose LastCommunicationTime is older than ClientExpiryTimeoutMins, together
    ''' with those already in mBadClients after failed callbacks. For each one it aborts the
    ''' callback channel, unsets its heartbeat line, removes it from mClients and raises
    ''' ClientTimedOut. Example: with a 5-minute timeout, a client last heard from 6 minutes ago is
    ''' dropped.
    ''' </summary>
    Private Sub CheckClientsAlive()
        mBadClients.AddRange( _
        (From c As ClientConnectionInfo In mClients
         Where
         ' AddRange enumerates the query at once, so mClients is no longer being read when entries
         ' are removed from it in the loop below.
         Not c Is Nothing AndAlso c.LastCommunicationTime.AddMinutes(ClientExpiryTimeoutMins) < Now))
        If mBadClients.Count <> 0 Then
            For Each client In mBadClients
                Dim msg As String = "Client timeout: " & client.IPEndpoint.Address.ToString
                ___BRDebug.Append(msg, DebugMode.Maximum)
                ' drop client
                Try
                    msg = "Aborting client callback"
                    ___BRDebug.Append(msg, DebugMode.Maximum)
                    Dim ico As ICommunicationObject = DirectCast(client.Callback, ICommunicationObject)
                    If ico IsNot Nothing Then
                        Try
                            ' Abort closes the channel at once without a graceful close, and any
                            ' exception it throws is ignored so that the client is still removed.
                            ico.Abort()
                        Catch ex As Exception

                        End Try
                    End If
                    msg = "Client callback aborted"
                    ___BRDebug.Append(msg, DebugMode.Maximum)
                Catch ex As Exception
                    msg = "Error aborting client callback: " & ex.Message
                    ___BRDebug.Append(msg, DebugMode.Maximum)
                End Try
                If client.HeartbeatLine IsNot Nothing Then
                    msg = "Unsetting client heartbeat line"
                    ___BRDebug.Append(msg, DebugMode.Maximum)
                    ' Clears the heartbeat line the client had claimed, so the line is not left in
                    ' the state set for a client that is gone.
                    UnsetHeartbeatLine(client.ClientHandle, client.HeartbeatLine.ServerDeviceIndex, client.HeartbeatLine.DeviceLineIndex)
                End If
                mClients.Remove(client)
                RaiseEvent ClientTimedOut(Me, New HardwareRequestEventArgs(client.IPEndpoint, client.ClientHandle, ""))
            Next
            ' Cleared after processing, so the dropped clients are not handled again on the next
            ' check.
            mBadClients.Clear()
        End If
    End Sub

#End Region

End Class

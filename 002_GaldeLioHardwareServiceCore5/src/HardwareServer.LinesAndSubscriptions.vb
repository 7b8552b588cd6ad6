Imports GaldeLio.Common5.Metrics
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading

''' <summary>
''' A hardware control server for devices connected to PC galdelio systems
''' </summary>
Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

    '' Internal events

    '' Variables

    Public Overloads Function UnRegister(ByVal ClientHandle As UInteger, Optional ByVal CheckIP As Boolean = True) As HardwareReturnCodeEnum

        '' Unregisters a client by removing it from the internal list of clients

        '' Returns
        '    OK
        '    NotRegistered
        '    CommunicationError

        ___BRDebug.EnterMethod()

        ' Everything below runs inside this Try, including reading the caller's endpoint. A
        ' failure at any step therefore ends in CommunicationError rather than an exception
        ' reaching the caller.
        Try

            Dim mFound As Boolean = False
            Dim mClient As ClientConnectionInfo = Nothing
            ' The caller's endpoint is read even when CheckIP is False. Outside a service call
            ' there is no current OperationContext, so this line throws and the method returns
            ' CommunicationError.
            Dim mClientProperties As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties( _
                RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            ' IPAddress.Parse throws on an address it cannot read, which also ends in
            ' CommunicationError.
            Dim mClientEndPoint As New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port)


            Dim msg As String = "Connection from " & mClientEndPoint.ToString

            ___BRDebug.Append(msg)

            ' The first entry with a matching handle wins. With CheckIP, an entry whose handle
            ' matches but whose endpoint does not is skipped and the search goes on. A handle
            ' presented from a different endpoint therefore yields NotRegistered.
            For Each ClientInfo As ClientConnectionInfo In mClients
                If ClientInfo.ClientHandle = ClientHandle Then
                    If CheckIP Then
                        If ModGeneral.CompareTo(ClientInfo.IPEndpoint, mClientEndPoint) Then
                            mClient = ClientInfo
                            mFound = True
                            Exit For
                        End If
                    Else
                        mClient = ClientInfo
                        mFound = True
                        Exit For
                    End If
                End If
            Next

            If mFound Then
                msg = "Found client, unregistering"
                ___BRDebug.Append(msg)

                '' Clear subscriptions
                mClient.ClearSubscriptions()

                ' UnsetHeartbeatLine ignores this client's own handle when it looks for other
                ' users of the line. The line is set to Clear unless another client still has it
                ' as its heartbeat line, whether or not this client has been removed from the list
                ' yet.
                If mClient.HeartbeatLine IsNot Nothing Then
                    UnsetHeartbeatLine(mClient.ClientHandle, mClient.HeartbeatLine.ServerDeviceIndex, mClient.HeartbeatLine.DeviceLineIndex)
                End If

                '' Remove from list of registered clients
                mClients.Remove(mClient)

            Else
                msg = "Not registered"
                ___BRDebug.Append(msg)
                ' This early return skips the ExitMethod call at the end of the method.
                Return HardwareReturnCodeEnum.NotRegistered

            End If

            ' mClient has already left mClients here. The reference is kept only to stamp the
            ' time, write the log entry and fill the event arguments. The log gets -1 for device
            ' and line because no single line is involved.
            mClient.LastCommunicationTime = Date.Now
            AddServerLogEntry(mClient, HardwareServerLogEntry.LogEntryTypeEnum.Unregister, CStr(-1), CStr(-1), HardwareLineStateEnum.Invalid, TimeSpan.Zero)

            '' Raise event
            RaiseEvent ClientUnregistered(Me, New HardwareRequestEventArgs(mClient.IPEndpoint, mClient.ClientHandle, ""))

            ''  OK
            UnRegister = HardwareReturnCodeEnum.OK

        Catch mex As Exception

            Dim msg As String = "Error unregistering: " & mex.Message
            ___BRDebug.Append(msg)

            '' Communication error
            UnRegister = HardwareReturnCodeEnum.CommunicationError

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Gets a hardware configuration status update
    ''' </summary>
    Public Function QueryHardware() As HardwareConfiguration Implements IHardwareServer.QueryHardware

        '' Queries the hardware for the current line states


        ___BRDebug.EnterMethod()

        ' Any exception in this block is only logged, for example from a missing operation context
        ' or an unreadable address. The configuration is still returned below.
        Try

            Dim mCBChannel As IHardwareCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()

            Dim mClientProperties As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties( _
                    RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

            Dim msg As String = "Connection from " & mClientProperties.Address
            ___BRDebug.Append(msg)

            '' Raise event
            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs( _
               New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port), -1, ""))

        Catch mex As Exception

            Dim msg As String = "Error querying hardware: " & mex.Message
            ___BRDebug.Append(msg)

        End Try

        ___BRDebug.ExitMethod()

        ' Devices of type DeviceBase2 are filtered out for callers of this interface. The result
        ' is a new configuration and a new list, but it holds the same device objects as mConfig.
        Return New HardwareConfiguration With {.Status = mConfig.Status, .Devices = mConfig.Devices.Where(Function(d) TypeOf d IsNot DeviceBase2).ToList()}

    End Function

    ''' <summary>
    ''' Gets a hardware configuration status update
    ''' </summary>
    Public Function QueryHardware2() As HardwareConfiguration Implements IHardwareServer2.QueryHardware2

        ___BRDebug.EnterMethod()

        Try
            Dim mCBChannel As IHardwareCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()

            Dim mClientProperties As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties( _
                    RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

            Dim msg As String = "Connection from " & mClientProperties.Address
            ___BRDebug.Append(msg)

            '' Raise event
            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs( _
                New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port), -1, ""))


        Catch mex As Exception

            Dim msg As String = "Error querying hardware: " & mex.Message
            ___BRDebug.Append(msg)

        End Try

        ___BRDebug.ExitMethod()

        ' Unlike QueryHardware, this returns the live mConfig object itself, with every device
        ' including DeviceBase2 types, rather than a filtered copy.
        Return mConfig

    End Function

    ''' <summary>
    ''' Sets a hardware line to the desired state
    ''' </summary>
    ''' <param name="ClientHandle">The client handle (returned from RegisterClient method)</param>
    ''' <param name="ServiceDeviceNumber">The device index</param>
    ''' <param name="LineNumber">The index within the device of the line to set</param>
    ''' <param name="newState">The desired new state</param>
    ''' <param name="Duration">The duration, if the line is to be pulsed</param>
    Public Function SetHardwareLine(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer, ByVal newState As HardwareLineStateEnum, _
                                    ByVal Duration As TimeSpan) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareLine

        '' Sets a hardware line to the desired state
        ''
        '' Returns
        ''   OK
        ''   NotRegistered
        ''   DeviceNotAvailable
        ''   LineNotAvailable
        ''   CommunicationError

        ___BRDebug.EnterMethod()

        Try

            Dim mFound As Boolean = False
            Dim mClient As ClientConnectionInfo = Nothing

            ' Finding the client also refreshes its LastCommunicationTime, so setting a line
            ' counts as contact from the client just as Ping does.
            For Each mExistingClient As ClientConnectionInfo In mClients
                If mExistingClient.ClientHandle = ClientHandle Then
                    mFound = True
                    mClient = mExistingClient
                    mExistingClient.LastCommunicationTime = Date.Now
                    Exit For
                End If
            Next

            If Not mFound Then
                Dim mErrorText As String = ("Client handle not registered")
                ___BRDebug.ExitMethod(mErrorText)
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            ' The client is needed only for the handle check and the log. The device and line
            ' checks happen inside InternalSetHardwareLine.
            Dim fr As HardwareReturnCodeEnum = InternalSetHardwareLine(ServiceDeviceNumber, LineNumber, newState, Duration, ClientHandle)

            ' Only a successful change is logged. The device and line are looked up again here
            ' because InternalSetHardwareLine returns just a code. A LineNotAvailable result is
            ' passed back but not logged.
            If fr = HardwareReturnCodeEnum.OK Then
                '' Add to log
                Dim d = mConfig.Devices.Where(Function(dev) dev.DeviceReference = ServiceDeviceNumber).FirstOrDefault()
                If d IsNot Nothing Then
                    Dim l = d.Lines.Where(Function(li) li.LineIndex = LineNumber).FirstOrDefault()
                    If l IsNot Nothing Then
                        AddClientLogEntry(mClient, HardwareServerLogEntry.LogEntryTypeEnum.SetLine, d.Description, l.Description, newState, Duration)
                    End If
                End If
            End If

            SetHardwareLine = fr

        Catch mex As Exception

            ' InternalSetHardwareLine has no handler of its own, so its exceptions end up here.
            ' They become CommunicationError and are not written to the debug log.
            SetHardwareLine = HardwareReturnCodeEnum.CommunicationError

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Looks up the device by DeviceReference and the line by LineIndex, then works out the new
    ''' output level and pulse timing. It calls the device only when something would change.
    ''' Exceptions are not caught here; SetHardwareLine turns them into CommunicationError.
    ''' </summary>
    Private Function InternalSetHardwareLine(ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer, ByVal newState As HardwareLineStateEnum, _
                                   ByVal Duration As TimeSpan, Optional ByVal SenderClientHandle As Integer = -1) As HardwareReturnCodeEnum

        '' Sets a hardware line to the desired state
        ''
        '' Returns
        ''   OK
        ''   DeviceNotAvailable
        ''   LineNotAvailable

        ___BRDebug.EnterMethod()

        'get the device
        Dim mTheDevice As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = ServiceDeviceNumber).FirstOrDefault()

        ' A missing device and a disabled one both give DeviceNotAvailable, so callers cannot tell
        ' them apart.
        If mTheDevice Is Nothing Then

            Dim mErrorText As String = "Device does not exist or is not configured"
            ___BRDebug.ExitMethod(mErrorText)
            Return HardwareReturnCodeEnum.DeviceNotAvailable

        Else

            If mTheDevice.Availability <> AvailabilityEnum.Enabled Then
                ' no comms
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            Dim myReturnCode As HardwareReturnCodeEnum

            '' Get the line to change
            Dim mTheLine As Line = mTheDevice.Lines.Where(Function(l) l.LineIndex() = LineNumber).FirstOrDefault()

            If mTheLine Is Nothing Then

                Dim msg As String = "Line is nothing"
                ___BRDebug.Append(msg)

                myReturnCode = HardwareReturnCodeEnum.LineNotAvailable

            Else

                Dim msg As String = String.Format("Device '{0}' line {1} now: {2}", mTheDevice.Description, mTheLine.LineIndex, newState.ToString())
                ___BRDebug.Append(msg)

                Dim isSet As Boolean
                ' The old pulse end and whether the line was pulsing are captured before the two
                ' lines below wipe the pulse fields. Both the change test and the patch bay update
                ' need the values from before this request.
                Dim previousPulseEnd As Date = mTheLine.PulseEnd
                Dim wasPulsed As Boolean = mTheLine.State = HardwareLineStateEnum.Pulse

                '' Change the line state
                mTheLine.PulseDuration = TimeSpan.Zero
                ' Resetting here means any state other than a valid pulse leaves the line with a
                ' zero duration and an end of Date.MinValue.
                mTheLine.PulseEnd = Date.MinValue

                '' Make sure the command is valid
                Select Case newState
                    ' Clear gives False and Set gives True. Pulse gives True only for a positive
                    ' duration: requested at time T for 2 seconds, PulseEnd becomes T plus 2
                    ' seconds. A Pulse with zero or negative duration, and any other state, leave
                    ' isSet False and the pulse fields reset.
                    Case HardwareLineStateEnum.Clear
                        isSet = False
                    Case HardwareLineStateEnum.Set
                        isSet = True
                    Case HardwareLineStateEnum.Pulse
                        '' Set the line for the indicated duration
                        If Duration > TimeSpan.Zero Then
                            isSet = True
                            mTheLine.PulseDuration = Duration
                            mTheLine.PulseEnd = Now.Add(Duration)
                        End If
                    ' Unsupported states fall through with isSet False, yet the method still ends
                    ' in OK below.
                    Case Else

                        '' Not yet supported, or a bogus call
                End Select

                ' The device is driven only when the output level, the state or a later pulse end
                ' differs. PulseEnd was reset to Date.MinValue above, so the third test can only
                ' be true for a pulse. Example: a line pulsing until T+2s gets a new 5 s pulse at
                ' T+1s. Its end moves to T+6s, so the pulse is reapplied even though level and
                ' state match. Repeating Set on a line that is already set and on sends nothing
                ' and tracks no metric, but still returns OK.
                If isSet <> mTheLine.IsOn Or newState <> mTheLine.State Or mTheLine.PulseEnd > previousPulseEnd Then

                    ' The shared mutex keeps a line change from running while SetHardwareConfig is
                    ' closing and reopening devices; virtual network devices are handed the same
                    ' mutex. Finally releases it even if ChangeLineState throws, and the exception
                    ' then leaves this method.
                    mMutex.WaitOne()
                    Try

                    '' Set the update time
                    mTheDevice.ChangeLineState(mTheLine, isSet, newState)

                    ' wasPulsed is the state before this request. UpdatePatchedPulseEnds returns
                    ' at once unless the line's state after ChangeLineState is Pulse. Patched
                    ' lines are therefore updated only when a pulse follows a pulse.
                    If wasPulsed Then
                        'the pulse end time changed => update all further pulse ends in the patch bay
                        UpdatePatchedPulseEnds(Tuple.Create(mTheDevice, mTheLine))
                    End If

                    Finally
                        mMutex.ReleaseMutex()
                    End Try

                    '' publish to metrics
                    Dim metricProperties As New Dictionary(Of String, Double)
                    ' The counts come from the line's State and PreviousState after the change,
                    ' and at most one of them becomes 1. Clear to Set counts a set, Set to Clear
                    ' counts a clear, and any move involving Pulse or another state counts
                    ' neither. The event is tracked on every applied change, after the mutex is
                    ' released, with a total of 0 or 1.
                    Dim setCount As Double = 0
                    Dim clearCount As Double = 0

                    If mTheLine.State = HardwareLineStateEnum.Set AndAlso mTheLine.PreviousState = HardwareLineStateEnum.Clear Then
                        setCount += 1
                    ElseIf mTheLine.State = HardwareLineStateEnum.Clear AndAlso mTheLine.PreviousState = HardwareLineStateEnum.Set Then
                        clearCount += 1
                    End If

                    metricProperties.Add("setCount", setCount)
                    metricProperties.Add("clearCount", clearCount)
                    metricProperties.Add("totalCount", setCount + clearCount)

                    MetricsWatcher.TrackEvent("OutputLinesChanged", Nothing, metricProperties)
                End If

                myReturnCode = HardwareReturnCodeEnum.OK

            End If

            ___BRDebug.ExitMethod(myReturnCode.ToString)
            Return myReturnCode

        End If

    End Function

    ''' <summary>
    ''' Changes the PulseEnd value of all patched lines which were patched with the changed line from to oldPulseEnd to newPulseEnd.
    ''' </summary>
    Private Sub UpdatePatchedPulseEnds(ByVal deviceAndLine As Tuple(Of DeviceBase, Line))
        ' Walks the patch bay outward from one line and copies its pulse end to each patched line.
        ' It recurses from every line whose ChangePulseEnd reports a change, so chains of links
        ' are followed depth first.
        Dim device As DeviceBase = deviceAndLine.Item1
        Dim line As Line = deviceAndLine.Item2

        ' Each recursive call passes the patched line, so the walk also stops at any patched line
        ' that is not in the Pulse state.
        If device Is Nothing OrElse line Is Nothing OrElse line.State <> HardwareLineStateEnum.Pulse Then
            Return
        End If

        For Each link As PatchBayLink In mPatchBay.Links
            Dim patchedline As Line = Nothing
            Dim patcheddevice As DeviceBase = Nothing
            ' A one-way link is followed only from its Device1/Line1 end to its Device2/Line2 end.
            ' A two-way link is followed from whichever end matches. A link matches only when both
            ' the device reference and the line index agree.
            If link.Direction = PatchBayLink.DirectionEnum.OneWay Then
                If link.Device1Reference = device.DeviceReference AndAlso link.Line1Reference = line.LineIndex Then
                    patcheddevice = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault()
                    If patcheddevice IsNot Nothing Then
                        patchedline = patcheddevice.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault()
                    End If
                End If
            ElseIf link.Direction = PatchBayLink.DirectionEnum.TwoWay Then
                If link.Device1Reference = device.DeviceReference AndAlso link.Line1Reference = line.LineIndex Then
                    patcheddevice = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device2Reference).FirstOrDefault()
                    If patcheddevice IsNot Nothing Then
                        patchedline = patcheddevice.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault()
                    End If
                ElseIf link.Device2Reference = device.DeviceReference AndAlso link.Line2Reference = line.LineIndex Then
                    patcheddevice = mConfig.Devices.Where(Function(d) d.DeviceReference = link.Device1Reference).FirstOrDefault()
                    If patcheddevice IsNot Nothing Then
                        patchedline = patcheddevice.Lines.Where(Function(l) l.LineIndex = link.Line1Reference).FirstOrDefault()
                    End If
                End If
            End If
            ' Recursion ends along a path when ChangePulseEnd returns False. A two-way link leads
            ' straight back to the line the walk came from. Ending the walk therefore depends on
            ' ChangePulseEnd reporting no change for a value the line already holds.
            If patchedline IsNot Nothing AndAlso patchedline.ChangePulseEnd(line.PulseEnd) Then
                'made a change => recurse
                UpdatePatchedPulseEnds(Tuple.Create(Of DeviceBase, Line)(patcheddevice, patchedline))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shared body of Subscribe and SubscribeWithStateReturn. currentLineState is written only when
    ''' both the device and the line are found; on every other path the caller's value is left as it
    ''' was.
    ''' </summary>
    Private Function SubscribeInternal(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum

        ___BRDebug.EnterMethod()

        Try
            '' Get the device we are subscribing to
            Dim d As DeviceBase = mConfig.Devices.Where(Function(dev) dev.DeviceReference = ServiceDeviceNumber).FirstOrDefault()

            ' The device checks run before the client is looked up. An unregistered handle asking
            ' for a missing or disabled device therefore gets DeviceNotAvailable, not
            ' NotRegistered.
            If d Is Nothing Then
                Dim computedHandle As HardwareReturnCodeEnum = HardwareReturnCodeEnum.DeviceNotAvailable
                ___BRDebug.ExitMethod(computedHandle.ToString())
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            If d.Availability <> AvailabilityEnum.Enabled Then
                ' no comms
                Dim computedHandle As HardwareReturnCodeEnum = HardwareReturnCodeEnum.DeviceNotAvailable
                ___BRDebug.ExitMethod(computedHandle.ToString())
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            Dim mClientProperties As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties( _
                                RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

            Dim mClientEndPoint As New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port)

            Dim msg As String = "Subscribe request from " & mClientEndPoint.Address.ToString
            ___BRDebug.Append(msg)

            '' Check if already subscribed
            For Each mExistingClient As ClientConnectionInfo In mClients

                ' The duplicate check goes by endpoint, not by handle. If any registered client at
                ' the caller's endpoint, under any handle, already subscribes to this line, the
                ' request is refused with AlreadySubscribed.
                If ModGeneral.CompareTo(mClientEndPoint, mExistingClient.IPEndpoint) Then
                    If mExistingClient.SubscribesToLine(ServiceDeviceNumber, LineNumber) Then
                        msg = "Client already subscribed"
                        ___BRDebug.ExitMethod(msg)
                        Return HardwareReturnCodeEnum.AlreadySubscribed
                    End If
                End If
            Next

            '' Update the client objects appropriately
            Dim mFound As Boolean = False
            Dim mClient As ClientConnectionInfo = Nothing

            For Each mExistingClient As ClientConnectionInfo In mClients

                ' The subscription is added here, before the line index is checked. An index the
                ' device does not have is still subscribed and still returns OK, only without a
                ' returned state or a log entry.
                If mExistingClient.ClientHandle = ClientHandle Then
                    msg = "Subscribing client to device " & ServiceDeviceNumber & " line " & LineNumber
                    ___BRDebug.Append(msg)

                    mExistingClient.LastCommunicationTime = Date.Now
                    mExistingClient.AddSubscription(ServiceDeviceNumber, LineNumber)
                    mClient = mExistingClient
                    mFound = True
                    Exit For
                End If

            Next

            If Not mFound Then
                msg = "Client handle not found"
                ___BRDebug.Append(msg)

                Return HardwareReturnCodeEnum.NotRegistered

            End If

            ' Unsubscribe sets this back to False once no client subscribes to any line of the
            ' device.
            d.HasSubscribers = True

            '' Add to log
            Dim mDevice = mConfig.Devices.Where(Function(dev) dev.DeviceReference = ServiceDeviceNumber).FirstOrDefault()
            If mDevice IsNot Nothing Then
                Dim mLine = mDevice.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault()
                If mLine IsNot Nothing Then
                    ' The caller receives the line's IsOn value, not its HardwareLineStateEnum
                    ' state.
                    currentLineState = mLine.IsOn
                    AddClientLogEntry(
                        mClient, HardwareServerLogEntry.LogEntryTypeEnum.Subscribe, mDevice.Description,
                        mLine.Description, HardwareLineStateEnum.Invalid, Nothing)
                End If
            End If

            '' Raise event
            RaiseEvent ClientSubscribe(Me, New HardwareRequestEventArgs(New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port), _
                                                                  ServiceDeviceNumber, LineNumber, ClientHandle))

            SubscribeInternal = HardwareReturnCodeEnum.OK

        Catch mex As Exception
            '' Communication error
            SubscribeInternal = HardwareReturnCodeEnum.CommunicationError

            Dim msg As String = "Error in subscribe: " & mex.Message
            ___BRDebug.Append(msg)

        End Try

        ___BRDebug.ExitMethod()

    End Function


    ''' <summary>
    ''' Subscribes a client to a device. Each request to a device will result in a MessageEventArgs that
    ''' may be handled by the client's event methods.
    ''' </summary>
    ''' <param name="ServiceDeviceNumber">The number of the device to subscribe to</param>
    ''' <param name="LineNumber">The line number to subscribe to</param>
    Public Function Subscribe(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Subscribe
        ' The literal False is passed ByRef, so the state SubscribeInternal writes is dropped.
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, False)
    End Function

    ''' <summary>
    ''' An alternative to the usual Subscibe method that returns the current state of the subscribed Line
    ''' </summary>
    Public Function SubscribeWithStateReturn(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum Implements IHardwareServerExt3.SubscribeWithStateReturn
        ' The caller's currentLineState is passed through ByRef, so the line's IsOn value reaches
        ' it when the line exists.
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, currentLineState)
    End Function

    ''' <summary>
    ''' Unsubscribes from device messages. Call carefully, since unsubscribed clients will not receive hardware messages. 
    ''' This does not automatically unlock the line.
    ''' </summary>
    Public Function Unsubscribe(ByVal ClientHandle As UInteger, ByVal ServiceDeviceNumber As Integer, ByVal LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Unsubscribe

        '' Unsubscribes from device messages. Call carefully, since unsubscribed clients will not receive hardware messages. 
        '' This does not automatically unlock the line.
        ''
        ''   OK
        ''   NotRegistered
        ''   DeviceNotAvailable
        ''   NotSubscribed
        ''   CommunicationError

        ___BRDebug.EnterMethod()

        Try
            Dim mFound As Boolean = False

            '' Make sure the client is registered
            For Each mClientInfo As ClientConnectionInfo In mClients

                ' This first pass only proves the handle is registered. The second pass below
                ' searches again for the subscription itself.
                If mClientInfo.ClientHandle = ClientHandle Then
                    mFound = True
                    Exit For
                End If
            Next

            '' Verify
            If Not mFound Then
                Dim computedHandle As HardwareReturnCodeEnum = HardwareReturnCodeEnum.NotRegistered
                ___BRDebug.ExitMethod(computedHandle.ToString())
                Return HardwareReturnCodeEnum.NotRegistered
            End If


            '' Get the device
            Dim mDevice As DeviceBase = mConfig.Devices.Where(Function(d) d.DeviceReference = ServiceDeviceNumber).FirstOrDefault()

            ' A missing or disabled device returns DeviceNotAvailable before any subscription is
            ' touched.
            If mDevice Is Nothing Then

                Dim computedHandle As HardwareReturnCodeEnum = HardwareReturnCodeEnum.DeviceNotAvailable
                ___BRDebug.ExitMethod(computedHandle.ToString())

                Return HardwareReturnCodeEnum.DeviceNotAvailable

            Else
                '' Check that device is available before attempting communication
                If mDevice.Availability <> AvailabilityEnum.Enabled Then
                    Dim computedHandle As HardwareReturnCodeEnum = HardwareReturnCodeEnum.DeviceNotAvailable
                    ___BRDebug.ExitMethod(computedHandle.ToString())
                    Return HardwareReturnCodeEnum.DeviceNotAvailable
                End If
            End If

            Dim mClient As ClientConnectionInfo = Nothing
            Dim mSubscriptionFound As Boolean = False

            ' Find the client object
            For Each mExistingClient As ClientConnectionInfo In mClients
                If mExistingClient.ClientHandle = ClientHandle Then
                    ' Only an entry with this handle that holds this device and line subscription
                    ' is changed. If none does, the result is NotSubscribed and nothing is
                    ' removed.
                    If mExistingClient.SubscribesToLine(ServiceDeviceNumber, LineNumber) Then
                        mExistingClient.RemoveSubscription(ServiceDeviceNumber, LineNumber)
                        mExistingClient.LastCommunicationTime = Date.Now
                        mClient = mExistingClient
                        mSubscriptionFound = True
                        Exit For
                    End If
                End If
            Next

            If Not mSubscriptionFound Then
                Dim mErrorText As String = "Client not subscribed"
                ___BRDebug.ExitMethod(mErrorText)
                Return HardwareReturnCodeEnum.NotSubscribed
            End If

            '' Device not subscribed by anybody - set flag
            If mClients.Where(Function(d) d.SubscribesToDevice(ServiceDeviceNumber)).FirstOrDefault() Is Nothing Then
                If mDevice IsNot Nothing Then
                    mDevice.HasSubscribers = False
                End If
            End If

            ' The endpoint is read after the subscription has been removed. If this throws, the
            ' subscription stays removed while the result is CommunicationError.
            Dim mClientProperties As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties( _
               RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)


            Dim msg As String = "Unsubscribe request from " & mClientProperties.Address
            ___BRDebug.Append(msg)

            '' Add to log
            If mDevice IsNot Nothing Then
                Dim mLine = mDevice.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault()
                If mLine IsNot Nothing Then
                    AddClientLogEntry(
                        mClient, HardwareServerLogEntry.LogEntryTypeEnum.Unsubscribe, mDevice.Description,
                        mLine.Description, HardwareLineStateEnum.Invalid, Nothing)
                End If
            End If

            '' Raise event
            RaiseEvent ClientUnsubscribe(Me, New HardwareRequestEventArgs(New IPEndPoint(Net.IPAddress.Parse(mClientProperties.Address), mClientProperties.Port), _
                                                                                    ServiceDeviceNumber, LineNumber, ClientHandle))

            Unsubscribe = HardwareReturnCodeEnum.OK


        Catch mex As Exception

            Dim msg As String = "Error unsubscribing: " & mex.Message
            ___BRDebug.Append(msg)

            '' Communication error
            Unsubscribe = HardwareReturnCodeEnum.CommunicationError

        End Try

        ___BRDebug.ExitMethod()

    End Function


End Class

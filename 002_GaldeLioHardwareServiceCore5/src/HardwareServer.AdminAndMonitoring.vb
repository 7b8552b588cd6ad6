Imports Microsoft.VisualBasic.Devices
Imports System.IO, System.ServiceModel, System.ServiceModel.Channels, System.Threading
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports System.Xml.Linq
Imports System.Collections.Concurrent
Imports System.Net.Sockets

Partial Public NotInheritable Class HardwareServer
    Implements IDisposable

    ''' <summary>
    ''' Answers the hardware service's admin and monitoring calls. These read the shared server
    ''' state: mClients, mConfig.Devices, LogEvents and mStartTime. A registered client can query a
    ''' line's on state, and an admin password unlocks the server state as an object or as a
    ''' self-contained HTML page. Monitoring subscriptions are accepted only from the local machine
    ''' and from handles already in mClients, and each change is logged through AddServerLogEntry.
    ''' The host's Closed and Faulted events are forwarded, the metrics watcher's timer sends usage
    ''' counts, and Dispose closes the host and the DAQNavi devices.
    ''' </summary>
    Public Function GetLineIsOn(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As Boolean
        ___BRDebug.EnterMethod()
        Dim ReturnValue As Boolean

        Try
            ' An unregistered handle returns False, the same value as a line that is off, so a
            ' caller cannot tell the two apart.
            Dim ClientRegistered = Me.mClients.Any(Function(c) c.ClientHandle = ClientHandle)
            If Not ClientRegistered Then
                ___BRDebug.ExitMethod("Client not registered")
                Return False
            End If

            'Validate the parameters
            Dim ErrorList As New List(Of HardwareEvent)

            'Get the device
            Dim DeviceFound As DeviceBase = Me.mConfig.Devices.Where(Function(d) d.DeviceReference = ServiceDeviceIndex).FirstOrDefault
            ' Devices are matched by DeviceReference, the number clients use, and Availability is
            ' not checked here.
            If DeviceFound Is Nothing Then
                ___BRDebug.ExitMethod("Device " & ServiceDeviceIndex & " is not available")
                Return False
            End If

            'Get the line
            Dim targetLine As Line = DeviceFound.Lines.Where(Function(l) l.LineIndex = LineIndex).FirstOrDefault
            ' Lines are matched by LineIndex; lines added through AddLines are numbered from 1.
            If targetLine Is Nothing Then
                ___BRDebug.ExitMethod("Line " & LineIndex & " is not available")
                Return False
            End If

            ' IsOn is the line's effective state, so a Flash line gives True or False depending on
            ' the phase of the last poll.
            ReturnValue = targetLine.IsOn

        Catch ex As Exception
            ' An exception also gives False, and only the log shows why.
            ReturnValue = False
            ___BRDebug.Append("Error getting line state: " & ex.Message)
        End Try

        ___BRDebug.ExitMethod()
        Return ReturnValue

    End Function


    ''' <summary>
    ''' With a wrong password the call still returns a HardwareServerState, but with none of its
    ''' fields filled in.
    ''' </summary>
    Public Function AdminQueryStateObject(Password As String) As HardwareServerState

        ___BRDebug.EnterMethod()
        Dim state = New HardwareServerState

        If (Password = Me.AdminPassword) Then

            Try
                state.StartTime = Me.mStartTime
                state.Devices = Me.mConfig.Devices
                state.Clients = Me.mClients
                state.ServerEvents = Me.LogEvents

            Catch ex As Exception
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

            End Try

        End If

        ___BRDebug.ExitMethod()
        Return state

    End Function


    Public Function AdminQueryState(Password As String) As String
        ' String.Compare with ignoreCase True makes the password match case-insensitive; a
        ' rejected call returns "" before any tracing starts.
        If (String.Compare(Password, Me.AdminPassword, True) <> 0) Then
            Return String.Empty
        End If
        ___BRDebug.EnterMethod()
        ' The body is built as one string, and only at the end is it wrapped in an html element
        ' that carries the toggle script.
        Dim responseHTML As String = ""
        Try
            ' Write the page header
            responseHTML = "<div style='padding:10px'><div style='width:100%;box-sizing: border-box;'>"

            ' Write the service start time
            Dim clientCounter = 1
            responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;height:28px;margin:5px'>"
            responseHTML += "<tr><td align='center' style='background-color: lightgray;text-align:center;background-color:#dddddd'>Service Information</td></tr>"
            responseHTML += "</table>"

            responseHTML += "<table><tr><td>Service Start Time:</td><td>" & Me.mStartTime & "</td></tr></table>"
            responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
            responseHTML += "<tr style='background-color: #eeeeee'>"
            ' Clicking the plus image calls ToggleElementExpanded from the script added below,
            ' which shows or hides serverDiv and swaps the icon.
            responseHTML += String.Format("<td style='width:24px;text-align:center'><img src='{0}' onclick=""javascript:ToggleElementExpanded(this, 'serverDiv');""></img></td>", IMAGE_PLUS_BASE64)
            responseHTML += "<td>Service Event Log</td></tr></table>"
            responseHTML += "<div id='serverDiv' style='width:80%;display:none;margin:20px'>"

            ' Write the server events table
            responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
            responseHTML += "<th align='left' style='height:20px'>Timestamp</th>"
            responseHTML += "<th align='left' style='height:20px'>Client Ref</th>"
            responseHTML += "<th align='left' style='height:20px'>Client Address</th>"
            responseHTML += "<th align='left' style='height:20px'>Event</th>"
            ' The newest entries come first; an entry with no client comes from the configuration
            ' editor and is shown as local.
            For Each logEvent In Me.LogEvents.OrderByDescending(Function(v) v.Timestamp)
                responseHTML += "<tr style='height:18px'>"
                responseHTML += "<td>" & ModGeneral.ToFixedFormat(logEvent.Timestamp, DateFormatEnum.dfYYYYMMDDHHMMSSFFF) & "</td>"
                If logEvent.Client Is Nothing Then
                    responseHTML += "<td>Configuration Editor</td>"
                    responseHTML += "<td>127.0.0.1</td>"
                Else
                    ' Text that clients supply is HTML-encoded before it goes into the page.
                    responseHTML += "<td>" & System.Net.WebUtility.HtmlEncode(logEvent.Client.TheirConnectionReference) & "</td>"
                    responseHTML += "<td>" & logEvent.Client.IPEndpoint.Address.ToString & "</td>"
                End If
                responseHTML += "<td>" & logEvent.Type.ToString & "</td>"
                responseHTML += "</tr>"
            Next
            responseHTML += "</table>"
            responseHTML += "</div>"
            responseHTML += "<p></p>"

            ' Write the clients table
            responseHTML += "<table><tr><td>Client connections:</td></tr></table>"
            ' These hidden images hold the two icons, and the script copies their src when it
            ' toggles a section.
            responseHTML += String.Format("<img id='plusImage' style='display:none;' src='{0}'></img>", IMAGE_PLUS_BASE64)
            responseHTML += String.Format("<img id='minusImage' style='display:none;' src='{0}'></img>", IMAGE_MINUS_BASE64)


            For Each client In Me.mClients
                responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
                responseHTML += "<tr style='background-color: #eeeeee'>"
                ' The counter is appended after the Format call, so the first client's onclick
                ' targets 'clientDiv1', the same id the div on the next line receives.
                responseHTML += String.Format("<td style='width:24px;text-align:center'><img src='{0}' onclick=""javascript:ToggleElementExpanded(this, 'clientDiv", IMAGE_PLUS_BASE64) & clientCounter & "');""></img></td>"
                responseHTML += "<td>" & System.Net.WebUtility.HtmlEncode(client.TheirConnectionReference) & "</td></tr></table>"
                responseHTML += "<div id='clientDiv" & clientCounter & "' style='width:80%;display:none;margin:20px'>"

                responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                responseHTML += "<th align='left' style='height:20px'>Timestamp</th>"
                responseHTML += "<th align='left' style='height:20px'>Event</th>"
                responseHTML += "<th align='left' style='height:20px'>Device</th>"
                responseHTML += "<th align='left' style='height:20px'>Line</th>"
                responseHTML += "<th align='left' style='height:20px'>Line State</th>"
                For Each logEvent In client.LogEvents.OrderByDescending(Function(v) v.Timestamp)
                    responseHTML += "<tr style='height:18px'>"
                    responseHTML += "<td>" & ModGeneral.ToFixedFormat(logEvent.Timestamp, DateFormatEnum.dfYYYYMMDDHHMMSSFFF) & "</td>"
                    responseHTML += "<td>" & logEvent.Type.ToString & "</td>"
                    responseHTML += "<td>" & System.Net.WebUtility.HtmlEncode(logEvent.DeviceName) & "</td>"
                    responseHTML += "<td>" & System.Net.WebUtility.HtmlEncode(logEvent.LineName) & "</td>"
                    ' Log entries that concern no line carry Invalid and are shown as n/a.
                    Select Case logEvent.LineState
                        Case HardwareLineStateEnum.Invalid
                            responseHTML += "<td>" & "n/a" & "</td>"
                        Case Else
                            responseHTML += "<td>" & logEvent.LineState.ToString & "</td>"
                    End Select
                    responseHTML += "</tr>"
                Next
                ' A client with an empty log gets one placeholder row, so its section is never
                ' blank.
                If client.LogEvents.Count = 0 Then
                    responseHTML += "<tr style='height:18px'>"
                    responseHTML += "<td>There are no events for this client.</td>"
                    responseHTML += "</tr>"
                End If

                responseHTML += "</table>"
                responseHTML += "</div>"

                clientCounter += 1
            Next


            ' Only enabled virtual network devices that have connected sockets get a section, with
            ' one row per remote endpoint.
            For Each device In Me.mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Type = HardwareDeviceTypeEnum.VirtualNetwork AndAlso d.Availability = AvailabilityEnum.Enabled)
                responseHTML += "<p></p>"
                Dim asVndDev = CType(device, VirtualNetworkDevice)
                If asVndDev.ConnectedClients IsNot Nothing AndAlso asVndDev.ConnectedClients.Count <> 0 Then
                    responseHTML += String.Format("<table><tr><td>{0} connections:</td></tr></table>", System.Net.WebUtility.HtmlEncode(asVndDev.Description))
                    For Each clientSocket In asVndDev.ConnectedClients
                        responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;background-color: lightgray;height:28px;margin:5px;border:0px'>"
                        responseHTML += "<tr style='background-color: #eeeeee'>"
                        responseHTML += "<td>" & clientSocket.RemoteEndPoint.ToString & "</td></tr></table>"
                        responseHTML += "<div id='clientDiv" & clientCounter & "' style='width:80%;display:none;margin:20px'>"

                        responseHTML += "<table cellpadding='0' cellspacing='0' style='width:100%;'>"
                        responseHTML += "<th align='left' style='height:20px'>Timestamp</th>"
                        responseHTML += "<th align='left' style='height:20px'>Event</th>"
                        responseHTML += "<th align='left' style='height:20px'>Device</th>"
                        responseHTML += "<th align='left' style='height:20px'>Line</th>"
                        responseHTML += "<th align='left' style='height:20px'>Line State</th>"
                        responseHTML += "</table>"
                        responseHTML += "</div>"

                        responseHTML += "</table>"
                    Next
                End If
            Next


            responseHTML += "</div></div>"

            ' Post-process the HTML for insertion of the scripts
            Dim docTree = New XElement("html")
            Dim bodyElement = New XElement("body")
            bodyElement.Add(New XAttribute("style", "margin:0px;padding:0px;font-family:Tahoma;font-size:9pt;"))
            ' The placeholder text stands in for the body because XElement would escape markup
            ' added as content; the real HTML is swapped in by string replacement after ToString.
            bodyElement.Add("BRSVCBODY")
            docTree.Add(bodyElement)
            Dim scriptElement = New XElement("script")
            scriptElement.Add(New XAttribute("type", "text/javascript"))
            ' The script contains no <, > or & characters, so XElement's escaping of text leaves
            ' it unchanged.
            scriptElement.Add(vbLf &
                "                       function ToggleElementExpanded(imgElement, divElementId)" & vbLf &
                "                       {" & vbLf &
                "                       var el = document.getElementById(divElementId);" & vbLf &
                "                       if (el.style.display == ""none"")" & vbLf &
                "                       {" & vbLf &
                "                       el.style.display = ""inline"";" & vbLf &
                "                       imgElement.src = document.getElementById(""minusImage"").src;" & vbLf &
                "                       }" & vbLf &
                "                       else" & vbLf &
                "                       {" & vbLf &
                "                       el.style.display = ""none"";" & vbLf &
                "                       imgElement.src = document.getElementById(""plusImage"").src;" & vbLf &
                "                       }" & vbLf &
                "                       }" & vbLf &
                "                       ")
            docTree.Add(scriptElement)

            ' The doctype is prepended as text because the XElement tree holds only the html
            ' element.
            responseHTML = "<!DOCTYPE html>" & docTree.ToString.Replace("BRSVCBODY", responseHTML)

        Catch ex As Exception
            ' Any exception while building the page gives an empty string, the same result as a
            ' wrong password.
            responseHTML = ""
            ___BRDebug.Append("Exception in AdminQueryState: " & ex.Message)
        End Try

        ___BRDebug.ExitMethod()

        Return responseHTML

    End Function

    ''' <summary>
    ''' Returns one entry for each line of each enabled device whose state is known; Invalid lines,
    ''' never read or set, are left out, and with no enabled devices the list is empty.
    ''' </summary>
    Public Function GetAllLineStates(ByVal Password As String) As List(Of CurrentLineState) Implements IHardwareServer.GetAllLineStates

        Dim returnList As New List(Of CurrentLineState)

        Dim devices = Me.mConfig.Devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.Availability = AvailabilityEnum.Enabled)
        If (devices Is Nothing OrElse devices.Count() = 0) Then
            Return returnList
        End If

        For Each dev As DeviceBase In devices
            Dim lines = dev.Lines.Where(Function(theLine) theLine.State <> HardwareLineStateEnum.Invalid)
            If (lines Is Nothing OrElse lines.Count() = 0) Then
                Continue For
            End If

            ' Each entry carries DeviceReference and LineIndex, the same numbers clients pass to
            ' the other calls.
            returnList.AddRange(lines.Select(Function(l) New CurrentLineState With {.ServiceDeviceIndex = dev.DeviceReference, .LineIndex = l.LineIndex, .LineState = l.State}))
        Next

        Return returnList
    End Function

    Public Function SubscribeToMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeToMonitoring
        ___BRDebug.EnterMethod()
        Dim ReturnValue As HardwareReturnCodeEnum
        Dim FoundClient As Boolean
        Dim ClientInfo As ClientConnectionInfo = Nothing
        Dim ep As RemoteEndpointMessageProperty

        ' Without an operation context, as in a call made in-process rather than over the service
        ' channel, the address check is skipped.
        Dim OperationContextAvailable = System.ServiceModel.OperationContext.Current IsNot Nothing

        'Allow localhost connections only
        If OperationContextAvailable Then
            ep = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
            Dim ipAddress As System.Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(ep.Address, ipAddress) Then
                ___BRDebug.ExitMethod("Could not parse client address of '" & ep.Address & "'")
                Return HardwareReturnCodeEnum.InternalError
            End If
            Dim ipe As New System.Net.IPEndPoint(ipAddress, ep.Port)
            ' Only loopback addresses pass here, while UnsubscribeFromMonitoring also accepts the
            ' machine's own addresses.
            If Not Net.IPAddress.IsLoopback(ipe.Address) Then
                ___BRDebug.ExitMethod("Client address is not local, exiting")
                Return HardwareReturnCodeEnum.PermissionDenied
            End If
        End If

        ' A full list still admits a handle that is already in it; with MaxClients 10 and 10
        ' clients, a registered handle passes and any other gets TooManyClients.
        Dim MaxClientsReached As Boolean = Me.mClients.Count >= Hardware.MaxClients AndAlso Not Me.mClients.Any(Function(c) c.ClientHandle = ClientHandle)
        If MaxClientsReached Then
            ReturnValue = HardwareReturnCodeEnum.TooManyClients
            ___BRDebug.ExitMethod(ReturnValue.ToString)
            Return ReturnValue
        End If

        'Check for already-registered client
        FoundClient = False
        For Each client In Me.mClients
            If client.ClientHandle = ClientHandle Then
                ' A subscription request counts as communication, so the client's
                ' LastCommunicationTime is refreshed.
                client.LastCommunicationTime = Date.Now
                ClientInfo = client
                FoundClient = True
                Exit For
            End If
        Next
        If Not FoundClient Then
            ___BRDebug.ExitMethod("Client handle not found")
            Return HardwareReturnCodeEnum.NotRegistered
        End If

        ' From now on the client also receives the events whose IsEditable is False, which are
        ' meant for monitoring clients only.
        ClientInfo.SubscribesToMonitoring = True

        ' Device -1, line -1 and Invalid mark an entry that concerns no line, and the state page
        ' shows it as n/a.
        AddServerLogEntry(ClientInfo, HardwareServerLogEntry.LogEntryTypeEnum.SubscribeToMonitoring, -1, -1, HardwareLineStateEnum.Invalid, TimeSpan.Zero)

        ___BRDebug.ExitMethod()
        Return HardwareReturnCodeEnum.OK

    End Function

    Public Function UnsubscribeFromMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnsubscribeFromMonitoring
        ___BRDebug.EnterMethod()
        Dim ReturnValue As HardwareReturnCodeEnum

        Try
            'Allow local connections only
            If OperationContext.Current IsNot Nothing Then
                Dim ep As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
                Dim ipAddress As System.Net.IPAddress = Nothing
                If Not Net.IPAddress.TryParse(ep.Address, ipAddress) Then
                    ___BRDebug.ExitMethod("Could not parse client address of '" & ep.Address & "'")
                    ' Returning 0 gives InternalError.
                    Return 0
                End If
                Dim ipe As New System.Net.IPEndPoint(ipAddress, ep.Port)
                ' The computer's own addresses come from a DNS lookup of its name, so a client
                ' that connects through one of them, and not only through loopback, counts as
                ' local; both sides are lowercased so IPv6 hex digits compare equally.
                Dim ipHostInfo As Net.IPHostEntry = Net.Dns.GetHostEntry(My.Computer.Name)
                Dim AddressFound As Boolean = Net.IPAddress.IsLoopback(ipe.Address)
                For Each address In ipHostInfo.AddressList
                    If address.ToString.ToLower = ipe.Address.ToString.ToLower Then
                        AddressFound = True
                        Exit For
                    End If
                Next
                If Not AddressFound Then
                    ___BRDebug.ExitMethod("Client address is not local, exiting")
                    Return HardwareReturnCodeEnum.PermissionDenied
                End If
            End If

            'Check for already-registered client
            Dim FoundClient As Boolean = False
            Dim ClientInfo As ClientConnectionInfo = Nothing
            For Each client In Me.mClients
                If client.ClientHandle = ClientHandle Then
                    FoundClient = True
                    ClientInfo = client
                    Exit For
                End If
            Next
            If Not FoundClient Then
                ReturnValue = HardwareReturnCodeEnum.NotRegistered
                ___BRDebug.ExitMethod(ReturnValue.ToString)
                Return ReturnValue
            End If

            ' The client stays registered and only stops receiving monitoring events.
            ClientInfo.SubscribesToMonitoring = False
            AddServerLogEntry(ClientInfo, HardwareServerLogEntry.LogEntryTypeEnum.UnsubscribeToMonitoring, -1, -1, HardwareLineStateEnum.Invalid, TimeSpan.Zero)

            Dim sourceEndpoint As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
            ___BRDebug.Append("Unsubscribe request from " & sourceEndpoint.Address)
            ReturnValue = HardwareReturnCodeEnum.OK

        Catch ex As Exception
            ___BRDebug.Append("Error unsubscribing from monitoring: " & ex.Message)
            ' Any exception, including a failed DNS lookup, gives CommunicationError.
            ReturnValue = HardwareReturnCodeEnum.CommunicationError

        End Try

        ___BRDebug.ExitMethod()
        Return ReturnValue

    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' The service host is closed before the DAQNavi devices are terminated. disposedValue is set
    ''' at the end, so any later call does nothing, and a call with disposing False only sets the
    ''' flag.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                If Me.mStoppedEvent IsNot Nothing Then
                    Me.mStoppedEvent.Dispose()
                End If

                'Terminate service
                If Me.mServiceHost IsNot Nothing Then
                    Me.mServiceHost.Close()
                End If

                DaqNaviDevices.TerminateDevices()

                If Me.mStoppedEvent IsNot Nothing Then
                    Me.mStoppedEvent.Dispose()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        Me.Dispose(True)
        ' The finalizer call is suppressed because the managed cleanup has already run.
        GC.SuppressFinalize(Me)

    End Sub


#End Region

#Region "Service Events"
    Private Sub mServiceHost_Closed(sender As Object, e As EventArgs) Handles mServiceHost.Closed
        ' Closed is forwarded with the host as sender, while Faulted is raised with this server as
        ' sender.
        RaiseEvent Closed(sender, e)
    End Sub

    Private Sub mServiceHost_Closing(sender As Object, e As EventArgs) Handles mServiceHost.Closing


    End Sub

    Private Sub mServiceHost_Faulted(sender As Object, e As EventArgs) Handles mServiceHost.Faulted

        RaiseEvent Faulted(Me, EventArgs.Empty)

    End Sub

    Private Sub mServiceHost_Opened(sender As Object, e As EventArgs) Handles mServiceHost.Opened


    End Sub

    Private Sub mServiceHost_Opening(sender As Object, e As EventArgs) Handles mServiceHost.Opening

    End Sub

    Private Sub MetricsWatcher_Timer(sender As GaldeLio.Common5.Metrics.ObjectWatcher, e As GaldeLio.Common5.Metrics.ObjectWatcher.TimerElapsedEventArgs) Handles MetricsWatcher.Timer
        ' The watcher's timer is what drives the periodic statistics.
        SendMetricsStatistics()
    End Sub

    Public Sub SendMetricsStatistics()

        ' With no watcher, no statistics are gathered at all.
        If (Me.MetricsWatcher Is Nothing) Then
            Exit Sub
        End If

        Try
            Dim stringDims As New Dictionary(Of String, String)
            Dim doubleDims As New Dictionary(Of String, Double)

            ' First-run of metrics service only
            If (Not Me._FirstRunStatsSent) Then
                stringDims.Add("reason", "firstRun")
                Me._FirstRunStatsSent = True
            Else
                stringDims.Add("reason", "periodic")
            End If

            ' Client connections
            Dim localClientCount As Integer = 0
            Dim remoteClientCount As Integer = 0

            ' VND devices enabled
            Dim vndDeviceUdpSendCount As Integer = 0
            Dim vndDeviceUdpListenCount As Integer = 0
            Dim vndDeviceTcpSendCount As Integer = 0
            Dim vndDeviceTcpListenCount As Integer = 0

            ' Device types enabled
            Dim devicesCount As Integer = 0
            Dim deviceTypesCount As Dictionary(Of HardwareDeviceTypeEnum, Integer) = New Dictionary(Of HardwareDeviceTypeEnum, Integer)

            ' Enumerate available devices
            For Each dev In Me.mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled)

                ' Number of total devices
                devicesCount = devicesCount + 1

                ' Insert/increment the device type enabled/used counter
                If deviceTypesCount.ContainsKey(dev.Type) Then
                    deviceTypesCount(dev.Type) += 1
                Else
                    deviceTypesCount.Add(dev.Type, 1)
                End If

                ' Increment the VND count if configured
                Select Case dev.Type
                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        ' Get the device and count the various connection types
                        Dim vndAsVnd As VirtualNetworkDevice = dev
                        If vndAsVnd.UdpSendEnabled Then vndDeviceUdpSendCount += 1
                        If vndAsVnd.UdpListenEnabled Then vndDeviceUdpListenCount += 1
                        ' TcpConnectEnabled devices are counted under the TCP send figure.
                        If vndAsVnd.TcpConnectEnabled Then vndDeviceTcpSendCount += 1
                        If vndAsVnd.TcpListenEnabled Then vndDeviceTcpListenCount += 1

                End Select
            Next
            doubleDims.Add("devicesCount", devicesCount)

            ' Enumerate client connections - Local or attached?
            For Each client In Me.mClients

                ' If the connection was a watchdog service, skip it
                If client.TheirConnectionReference.StartsWith("ServiceMonitor-") Then
                    Continue For
                End If

                ' Local connections
                Dim localAddresses As List(Of String) = Net.Dns.GetHostEntry(Net.Dns.GetHostName()).AddressList.Select(Function(a) a.ToString()).ToList()
                localAddresses.Add("127.0.0.1")
                localAddresses.Add("::1")
                If (localAddresses.Distinct.ToList().Contains(client.IPEndpoint.Address.ToString())) Then
                    localClientCount = localClientCount + 1
                Else
                    remoteClientCount = remoteClientCount + 1
                End If
            Next

            With doubleDims
                .Add("localConnectionCount", localClientCount)
                .Add("remoteConnectionCount", remoteClientCount)
                .Add("vndDeviceUdpSendCount", vndDeviceUdpSendCount)
                .Add("vndDeviceUdpListenCount", vndDeviceUdpListenCount)
                .Add("vndDeviceTcpSendCount", vndDeviceTcpSendCount)
                .Add("vndDeviceTcpListenCount", vndDeviceTcpListenCount)
                For Each devDescr In deviceTypesCount
                    .Add(String.Format("deviceTypesCount.{0}", devDescr.Key.ToString()), devDescr.Value)
                Next
            End With

            ' One event is sent per call, with the reason as its text dimension and all counts as
            ' numeric dimensions.
            Me.MetricsWatcher.TrackEvent("DeviceConnections.Statistics", stringDims, doubleDims)

        Catch ex As Exception
            ' A failure is only logged, and the next timer tick tries again.
            ___BRDebug.AppendException(DebugMode.Normal, ex)

        End Try

    End Sub

#End Region

    Public Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum Implements IHardwareServerIPC.GetPatchBayConfiguration

        ' Always returns OK, whatever mPatchBay holds, including Nothing.
        config = Me.mPatchBay
        Return HardwareReturnCodeEnum.OK

    End Function


End Class

' Implements the device-discovery, configuration and heartbeat operations of the hardware service
' contract. The discovery methods probe each hardware family (DAQ, joysticks, COM ports, BMC
' USB-PIO and the switcher) and return candidate devices marked Disabled, each family with its own
' DeviceReference base (100, 400, 500, 600, 700). SetHardwareConfig accepts a configuration only
' from a local caller and saves it. While holding mMutex it then closes the old devices, restarts
' the DAQ subsystem, swaps mConfig and opens the enabled devices. The heartbeat and line-state
' calls find devices in mConfig by DeviceReference and lines by LineIndex, checking the client
' handle against mClients. A heartbeat line is set to Flash on register and returned to Clear only
' when no other client still uses it.
Imports System.ServiceModel.Channels
Imports System.ServiceModel

Imports System.Data.SqlClient
Imports System.IO

Imports System.Drawing
Imports System.Xml

Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Rest.Domain

Imports Automation.BDaq


Imports System.Threading.Timer
Imports System.ServiceModel.Description


Partial Public NotInheritable Class HardwareServer
  Implements IHardwareServer, IDisposable


#Region "Private Declarations"



#End Region


#Region "Public Methods"



#Region "Operation Contracts"


  ''' <summary>
  ''' Keeps a client counted as alive by refreshing LastCommunicationTime on the first client whose
  ''' handle matches.
  ''' </summary>
  Public Function Ping(ClientHandle As UInteger) As HardwareReturnCodeEnum Implements IHardwareServer.Ping

    Try
      ' Have to do this to stop clients being purged because they appear to be incognito
      For Each tClient As ClientConnectionInfo In mClients.Where(Function(client) client.ClientHandle = ClientHandle)
        tClient.LastCommunicationTime = Now
        Exit For
      Next
      ' An unknown handle is not reported: the result is OK whether or not any client matched.
      Return HardwareReturnCodeEnum.OK
    Catch ex As Exception
      Debug.Append("Error in incoming Ping request: " & ex.Message)
      Return HardwareReturnCodeEnum.CommunicationError
    End Try

  End Function

  ''' <summary>
  ''' Sets the hardware configuration to be used
  ''' </summary>
  Public Function SetHardwareConfig(newConfig As HardwareConfiguration) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareConfig

    Debug.EnterMethod()

    ' A Nothing configuration is accepted as a no-op, so the current devices stay open and
    ' untouched.
    If newConfig Is Nothing Then Return HardwareReturnCodeEnum.OK

    ' if this client is remote then disallow!!
    If OperationContext.Current IsNot Nothing Then

      ' if this client is remote then disallow!!
      Dim endpoint As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)

      ' If the address cannot be parsed, Exit Function leaves without assigning a result, so the
      ' caller receives the enum's default value and nothing is saved or reopened.
      Dim parsedClientAddress As System.Net.IPAddress = Nothing
      If Not System.Net.IPAddress.TryParse(endpoint.Address, parsedClientAddress) Then
        Debug.ExitMethod("Could not parse client address of '" & endpoint.Address & "'")
        Exit Function
      End If

      Dim clientEndpoint As New System.Net.IPEndPoint(parsedClientAddress, endpoint.Port)

      ' A caller counts as local only if its address string, compared case-insensitively, equals
      ' one of the addresses DNS returns for this machine's name.
      Dim localHE = System.Net.Dns.GetHostEntry(My.Computer.Name)

      Dim clientIsLocal As Boolean = False

      For Each local In localHE.AddressList
        If local.ToString.ToLower = clientEndpoint.Address.ToString.ToLower Then
          clientIsLocal = True
          Exit For
        End If
      Next local

      If Not clientIsLocal Then
        Debug.ExitMethod("Client address is not local, exiting")
        Exit Function
      End If

    End If

    ' The configuration lives in a per-profile folder; CreateDirectory does nothing when the
    ' folder already exists.
    Dim tConfigdir As String = General.GetLocalFilesDirectory(mProfileName) & "\Hardware Service v5\"


    Try
      Directory.CreateDirectory(tConfigdir)

    Catch ex As Exception
      Debug.ExitMethod("Create directory failed : " & ex.Message)
      Exit Function
    End Try

    ' The file name is appended only after the directory exists, so WriteConfiguration gets a full
    ' file path.
    tConfigdir = tConfigdir & Hardware.ConfigFilename

    ' save the new config 
    WriteConfiguration(mProfileName, newConfig, tConfigdir)


    ' Notify everyone that the hardware has changed
    For i As Integer = mClients.Count - 1 To 0 Step -1
      ' Walks the client list from the last entry to the first and writes one log line per client.
      Debug.Append("Telling " & mClients(i).IPEndpoint.Address.ToString & " H/W has changed.")
    Next i

    ' The whole device swap runs while holding mMutex, the same object later handed to
    ' VirtualNetwork devices. The Finally releases it even if a step throws.
    mMutex.WaitOne()
    Try


      ' Close all devices and dispose of
      For Each device In mConfig.Devices
        ' Each Close has its own Try, so one device failing to close does not stop the rest or the
        ' DAQ restart.
        Try
          device.Close()
        Catch ex As Exception
          Debug.Append("Error closing device " & device.Description & " : " & ex.Message)
        End Try
        device = Nothing
      Next device

      ' Close the daq subsystem
      TerminateDAQDevices()

      ' The new configuration is installed only after the old devices are closed and DAQ is
      ' terminated, and before DAQ is initialised again.
      mConfig = newConfig
      ' An empty entry in a client's list is dropped, so that the lookups by reference never meet one.
      mConfig.Devices.RemoveAll(Function(d) d Is Nothing)

      ' Bring back up with new config
      InitialiseDAQDevices()

      ' Only enabled devices are opened, each after ServerInfo is set. A failing Open is logged
      ' and the loop moves on to the next device.
      For Each device In (From d In mConfig.Devices Where d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled)
        device.ServerInfo = mServerInfo
        ' The cast relies on every device whose Type is VirtualNetwork being a
        ' VirtualNetworkDevice instance.
        If device.Type = HardwareDeviceTypeEnum.VirtualNetwork Then CType(device, VirtualNetworkDevice).Mutex = mMutex
        Try
          device.Open()
        Catch ex As Exception
          Debug.Append("Error opening device " & device.Description & " : " & ex.Message)
        End Try
        ' Modified is cleared for every enabled device, including one whose Open just failed.
        device.Modified = False
      Next

      ' Recorded as a server-wide event, with no client and -1 in the two index slots.
      AddServerLogEntry(Nothing, HardwareServerLogEntry.LogEntryTypeEnum.SetConfig, -1, -1, HardwareLineStateEnum.Invalid, TimeSpan.Zero)

      ' ExitMethod runs inside the Try, so it is logged before the mutex is released.
      Debug.ExitMethod()
    Finally
      mMutex.ReleaseMutex()
    End Try

    ' OK is returned only on the full path; the early exits above return the default value
    ' instead.
    Return HardwareReturnCodeEnum.OK

  End Function

  ''' <summary>
  ''' Finds any supported DAQ devices and returns DeviceInfo object
  ''' The devices will then be aviliable for use in the Flash/Lock interfaces
  ''' </summary>
  Public Function GetAvailableDaqDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableDaqDevices

    Dim retVal As New List(Of DeviceBase)

    ' When DAQ is disabled, the caller gets an empty list rather than Nothing.
    If mDaqEnabled = True Then
      Dim naviDevices As New DaqNaviDevices
      retVal = naviDevices.QueryDevices
    End If

    Return retVal
  End Function

  ''' <summary>
  ''' Finds any supported Joystick devices attached and returns DeviceInfo object
  ''' </summary>
  Public Function GetAvailableJoystickDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableJoystickDevices

    Dim hardware As New List(Of DeviceBase)


    Try

      Debug.Append("Enumerating joysticks/controllers...")

      ' References start at 100 and go up only for slots that pass the caps check. For example, if
      ' only slots 0 and 2 report caps, they become 100 and 101.
      Dim tJoystickRef As Integer = 100

      ' Each slot index from 0 to this count minus one is probed.
      Dim numj As Integer = NativeMethods.joyGetNumDevs()

      Dim jycaps As New JOYCAPSW
      Dim sizeofjoycaps As Integer = Marshal.SizeOf(jycaps)

      For i As Integer = 0 To numj - 1


        ' The same structure is refilled for each slot. A non-zero wCaps is taken to mean a device
        ' is present.
        NativeMethods.joyGetDevCapsW(i, jycaps, sizeofjoycaps)

        If jycaps.wCaps > 0 Then

          ' The driver slot index becomes DeviceHandle, and the device starts Disabled like the
          ' other discovery results.
          Dim joyDevice As New JoystickDevice With {.Description = jycaps.szPname, .DeviceHandle = i, .DeviceReference = tJoystickRef, .Availability = AvailabilityEnum.Disabled}

          Debug.Append("Found controller " & joyDevice.Description)

          ' Create one line for each button
          joyDevice.InputLineCount = jycaps.wNumButtons

          ' Add X and Y direction lines
          ' N.B. (I think!) there should be two lines for each axis - one for each direction
          joyDevice.ExtraInputLineCount += 2 ' X

          ' Each axis adds two extra lines on top of the button lines; the checks below add more
          ' according to wCaps bits.
          joyDevice.ExtraInputLineCount += 2 ' Y

          ' Z Axis?
          If (jycaps.wCaps And 16) <> 0 Then
            ' Bit 16 adds four lines, while bits 2, 4 and 8 add two lines each.
            joyDevice.ExtraInputLineCount += 4
          End If

          If (jycaps.wCaps And 2) <> 0 Then
            joyDevice.ExtraInputLineCount += 2
          End If

          If (jycaps.wCaps And 4) <> 0 Then
            joyDevice.ExtraInputLineCount += 2
          End If

          If (jycaps.wCaps And 8) <> 0 Then
            joyDevice.ExtraInputLineCount += 2
          End If

          ' Line indexes are 1-based, with button lines first and then the extra lines, all of
          ' them green Input lines. For example, 6 buttons and wCaps 18 give 6 + 2 + 2 + 4 + 2 =
          ' 16 lines, numbered 1 to 16.
          For la As Integer = 1 To joyDevice.InputLineCount + joyDevice.ExtraInputLineCount
            Dim line As New Line With {.LineType = HardwareLineTypeEnum.Input, .LineIndex = la, .Description = "Input Line " & la, .Color = Color.Green.ToArgb}
            joyDevice.Lines.Add(line)
          Next

          hardware.Add(joyDevice)

          tJoystickRef += 1

        End If

      Next

    Catch ex As Exception
      ' An exception ends the enumeration, but the devices added before it are still returned.
      Debug.Append("Error enumerating joystick controllers: " & ex.Message)
    End Try


    Return hardware

  End Function


  ''' <summary>
  ''' Enumerates available devices on the COM ports of the host machine
  ''' </summary>
  Public Function GetAvailableSerialDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableSerialDevices

    Dim hardware As New List(Of DeviceBase)

    Dim tSerialRef As Integer = 400


    For Each port In System.IO.Ports.SerialPort.GetPortNames

      ' The reference comes from the port's number, so "COM3" gives 403 and "COM10" gives 410. A
      ' name with no digits after COM gives 400, because Val of the remainder is 0.
      Dim device As New RS232Device With {.DeviceReference = (400 + Val(Replace(port.ToUpper, "COM", ""))), .PortName = port, .Availability = AvailabilityEnum.Disabled}

      hardware.Add(device)
      tSerialRef += 1

    Next

    Return hardware

  End Function


  ''' <summary>
  ''' Enumerates available devices on the COM ports of the host machine
  ''' </summary>
  Public Function GetAvailableKMTronicDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableKMTronicDevices

    Dim hardware As New List(Of DeviceBase)

    Dim tSerialRef As Integer = 500


    For Each port In System.IO.Ports.SerialPort.GetPortNames

      ' The same COM ports are offered again as KMTronic candidates on base 500, so "COM3" gives
      ' 503.
      Dim device As New KMTronicDevice With {.DeviceReference = (500 + Val(Replace(port.ToUpper, "COM", ""))), .PortName = port, .Availability = AvailabilityEnum.Disabled}

      hardware.Add(device)
      tSerialRef += 1

    Next

    Return hardware

  End Function


  ''' <summary>
  ''' Enumerates available BMC USB PIO devices
  ''' </summary>
  Public Function GetAvailableBmcUsbDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableBmcUsbDevices

    Debug.EnterMethod()

    ' A list already held in mBMCMUSBPIODevices is returned as is; this method only reads that
    ' field and never assigns it.
    If mBMCMUSBPIODevices IsNot Nothing Then
      Debug.ExitMethod()
      Return mBMCMUSBPIODevices
    End If

    Dim hardware As New List(Of DeviceBase)

    ' Probes indexes 0 to 9 by opening "USB-PIO:n". A handle above -1 means a board answered, and
    ' the handle is closed at once so probing does not keep it open.
    For deviceIndex As Integer = 0 To 9

      Try

        Dim DeviceNumber As Integer
        DeviceNumber = LIBAD4.LIBAD.ad_open($"USB-PIO:{deviceIndex}")

        If DeviceNumber > -1 Then

          LIBAD4.LIBAD.ad_close(DeviceNumber)


          Dim device As New BmcmUsbPioDevice

          device.Description = "USB-PIO Device " & deviceIndex
          device.DeviceIdOrSerial = deviceIndex
          ' The reference is 600 plus the probe index, so index 2 becomes 602.
          device.DeviceReference = 600 + deviceIndex
          device.Availability = AvailabilityEnum.Disabled

          hardware.Add(device)

        End If


      Catch ex As Exception
        ' An exception at one index is logged and probing continues with the next index.
        Debug.Append(ex.Message)
      End Try

    Next

    Debug.ExitMethod()

    Return hardware


  End Function


  Public Function GetAvailableBrSwitcherDevices() As List(Of DeviceBase) Implements IHardwareServer.GetAvailableBrSwitcherDevices

    Dim hardware As New List(Of DeviceBase)

    ' At most one switcher is reported, always with reference 700, and only when SwitcherApi
    ' currently holds a device.
    If SwitcherApi.Device IsNot Nothing Then

      Dim device As New BRSwitcherDevice With {.SerialNumber = SwitcherApi.Device.SerialNumber}
      device.SetType(SwitcherApi.Device.Type)

      device.DeviceReference = 700
      device.Availability = AvailabilityEnum.Disabled

      hardware.Add(device)


    End If

    Return hardware


  End Function


  Public Function GetAvailableHardware() As HardwareConfiguration Implements IHardwareServer.GetAvailableHardware

    Dim Config As New HardwareConfiguration

    ' Filters the live configuration down to its non-Nothing, enabled devices.
    Config.Devices.AddRange(From d In mConfig.Devices Where d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled)

    Return Config

  End Function

  Public Function GetAllHardware() As HardwareConfiguration Implements IHardwareServer.GetAllHardware

    Debug.EnterMethod()

    Dim tConfig As New HardwareConfiguration

    ' Combines the DAQ, joystick, BMC and switcher discovery lists; the serial and KMTronic lists
    ' are fetched through their own calls. The BMC entry may be the cached list.
    With tConfig.Devices
      .AddRange(GetAvailableDaqDevices)
      .AddRange(GetAvailableJoystickDevices)
      .AddRange(GetAvailableBmcUsbDevices)
      .AddRange(GetAvailableBrSwitcherDevices)

    End With

    Debug.ExitMethod()

    Return tConfig

  End Function


  Public Function RegisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.RegisterHeartbeatLine

    Debug.EnterMethod()

    Try

      Dim valid As Boolean = False
      Dim rClient As ClientConnectionInfo = Nothing

      ' Finds the caller and refreshes its LastCommunicationTime before any device checks are
      ' made.
      For Each client In mClients
        If client.ClientHandle = ClientHandle Then
          valid = True
          client.LastCommunicationTime = Now
          rClient = client
          Exit For
        End If
      Next

      If Not valid Then
        Debug.ExitMethod("Client handle " & ClientHandle & " is not registered")
        Return HardwareReturnCodeEnum.NotRegistered
      End If

      ' Devices are looked up by DeviceReference, which the caller passes as DeviceIndex.
      Dim device As DeviceBase = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = DeviceIndex).FirstOrDefault

      ' A missing device and a device that is present but not enabled both report
      ' DeviceNotAvailable.
      If device Is Nothing Then
        Debug.ExitMethod("Device " & DeviceIndex & " is not available")
        Return HardwareReturnCodeEnum.DeviceNotAvailable
      End If

      If device.Availability <> AvailabilityEnum.Enabled Then
        Debug.ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
        Return HardwareReturnCodeEnum.DeviceNotAvailable
      End If

      Dim tLine = (From l In device.Lines Where l.LineIndex = LineIndex).FirstOrDefault

      If tLine Is Nothing Then
        Debug.ExitMethod("Line " & LineIndex & " is not available")
        Return HardwareReturnCodeEnum.LineNotAvailable
      End If

      ' Only output lines can carry a heartbeat.
      If tLine.LineType <> HardwareLineTypeEnum.Output Then
        Debug.ExitMethod("Line " & LineIndex & " is not an output line")
        Return HardwareReturnCodeEnum.NotAnOutputLine
      End If


      ' An existing heartbeat record is kept as it is. A second registration naming another line
      ' still sets that line to Flash but leaves the record pointing at the first line.
      If rClient.HeartbeatLine Is Nothing Then
        rClient.HeartbeatLine = New ClientLineSubscription()
        With rClient.HeartbeatLine
          .ServerDeviceIndex = DeviceIndex
          .DeviceLineIndex = LineIndex
        End With
      End If

      tLine.State = HardwareLineStateEnum.Flash

      If tLine IsNot Nothing Then
        AddClientLogEntry(rClient, HardwareServerLogEntry.LogEntryTypeEnum.RegisterHeartbeat, device.Description, tLine.Description, HardwareLineStateEnum.Invalid, TimeSpan.Zero)
      End If

      ' The result is set through the function name so that the single ExitMethod below runs on
      ' both the success and the exception paths.
      RegisterHeartbeatLine = HardwareReturnCodeEnum.OK

    Catch ex As Exception
      RegisterHeartbeatLine = HardwareReturnCodeEnum.CommunicationError
      Debug.Append("Error registering heartbeat line: " & ex.Message)
    End Try

    Debug.ExitMethod()

  End Function

  Public Function UnregisterHeartbeatLine(ClientHandle As UInteger, DeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnregisterHeartbeatLine

    Dim tStr As String = "Client handle " & ClientHandle

    Debug.EnterMethod(tStr)

    Dim valid As Boolean = False

    Try

      ' Unlike registration, the device is checked before the client, so an unknown device gives
      ' DeviceNotAvailable even for an unregistered handle.
      Dim tDevice As DeviceBase = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = DeviceIndex).FirstOrDefault

      If tDevice Is Nothing Then
        Debug.ExitMethod("Device " & DeviceIndex & " is not available")
        Return HardwareReturnCodeEnum.DeviceNotAvailable
      End If

      If tDevice.Availability <> AvailabilityEnum.Enabled Then
        Dim ret As HardwareReturnCodeEnum = HardwareReturnCodeEnum.DeviceNotAvailable
        Debug.ExitMethod(ret.ToString)
        Return HardwareReturnCodeEnum.DeviceNotAvailable
      End If

      Dim tClient As ClientConnectionInfo = Nothing

      For Each client As ClientConnectionInfo In mClients

        If client.ClientHandle = ClientHandle Then
          valid = True
          client.LastCommunicationTime = Now
          tClient = client
          Exit For
        End If

      Next

      If Not valid Then
        Debug.ExitMethod("Client handle not registered")
        Return HardwareReturnCodeEnum.NotRegistered
      End If

      ' A client with no heartbeat record still goes on to UnsetHeartbeatLine for the line it
      ' named.
      If tClient.HeartbeatLine IsNot Nothing Then

        ' A request naming a different device or line is refused, and the client's record is left
        ' in place.
        If tClient.HeartbeatLine.ServerDeviceIndex <> DeviceIndex OrElse tClient.HeartbeatLine.DeviceLineIndex <> LineIndex Then

          Debug.ExitMethod("Heartbeat line not registered")
          Return HardwareReturnCodeEnum.HeartbeatLineNotRegistered

        End If

        tClient.HeartbeatLine = Nothing

      End If

      ' UnsetHeartbeatLine decides whether the line actually goes back to Clear.
      UnregisterHeartbeatLine = UnsetHeartbeatLine(ClientHandle, DeviceIndex, LineIndex)

      ' The unregister is logged only when the unset succeeded and the line still exists.
      If UnregisterHeartbeatLine = HardwareReturnCodeEnum.OK Then

        Dim tLine = (From l In tDevice.Lines Where l.LineIndex = LineIndex).FirstOrDefault

        If tLine IsNot Nothing Then
          AddClientLogEntry(tClient, HardwareServerLogEntry.LogEntryTypeEnum.UnregisterHeartbeat, tDevice.Description, tLine.Description, HardwareLineStateEnum.Invalid, TimeSpan.Zero)
        End If

      End If

    Catch ex As Exception
      UnregisterHeartbeatLine = HardwareReturnCodeEnum.CommunicationError
      Debug.Append("Error unregistering heartbeat line: " & ex.Message)
    End Try

    Debug.ExitMethod()


  End Function

  Private Function UnsetHeartbeatLine(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareReturnCodeEnum

    Debug.EnterMethod()


    Try


      ' The line is cleared unless another client still has it as its heartbeat line.
      Dim rClient As ClientConnectionInfo = mClients.Where(Function(client) client.ClientHandle <> ClientHandle AndAlso client.HeartbeatLine IsNot Nothing AndAlso client.HeartbeatLine.ServerDeviceIndex = ServiceDeviceIndex AndAlso client.HeartbeatLine.DeviceLineIndex = LineIndex).FirstOrDefault
      If rClient Is Nothing Then

        Dim device As DeviceBase = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = ServiceDeviceIndex).FirstOrDefault
        If device IsNot Nothing Then

          Dim tLine As Line = (From l In device.Lines Where l.LineIndex = LineIndex).FirstOrDefault
          If tLine IsNot Nothing Then
            tLine.State = HardwareLineStateEnum.Clear
          End If

        End If

      End If

      ' OK is returned even when the device or line could not be found.
      UnsetHeartbeatLine = HardwareReturnCodeEnum.OK

    Catch ex As Exception
      UnsetHeartbeatLine = HardwareReturnCodeEnum.CommunicationError
      Debug.Append("Error unsetting heartbeat line: " & ex.Message)
    End Try

    Debug.ExitMethod()


  End Function

  ''' <summary>
  ''' Unlike the other calls, this one does not refresh LastCommunicationTime and does not check the
  ''' device's Availability.
  ''' </summary>
  Public Function GetLineState(ClientHandle As UInteger, ServiceDeviceIndex As Integer, LineIndex As Integer) As HardwareLineStateEnum Implements IHardwareServer.GetLineState

    Debug.EnterMethod()

    Try

      Dim valid As Boolean = False
      For Each client In mClients
        If client.ClientHandle = ClientHandle Then
          valid = True
          Exit For
        End If
      Next

      If Not valid Then
        Debug.ExitMethod("Client not registered")
        ' Clear is returned for an unregistered client, a missing device, a missing line or an
        ' error, so a caller cannot tell these cases apart from a line that is really clear.
        Return HardwareLineStateEnum.Clear
      End If

      Dim tEvents As New List(Of HardwareEvent) ' Dummy list


      Dim device As DeviceBase = (From d As DeviceBase In mConfig.Devices Where d.DeviceReference = ServiceDeviceIndex).FirstOrDefault
      If device Is Nothing Then
        Debug.ExitMethod("Device " & ServiceDeviceIndex & " is not available")
        Return HardwareLineStateEnum.Clear
      End If

      Dim tLine = (From l In device.Lines Where l.LineIndex = LineIndex).FirstOrDefault
      If tLine Is Nothing Then
        Debug.ExitMethod("Line " & LineIndex & " is not available")
        Return HardwareLineStateEnum.Clear
      End If

      GetLineState = tLine.State

    Catch ex As Exception
      GetLineState = HardwareLineStateEnum.Clear
      Debug.Append("Error getting line state: " & ex.Message)
    End Try

    Debug.ExitMethod()

  End Function


#End Region 'Operation Contracts


#End Region 'Public Methods


End Class

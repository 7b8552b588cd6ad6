' Saves and loads the hardware service's settings as an XML file holding the TCP port, latency,
' devices with their hardware lines, and the patch bay. ReadConfiguration builds the profile's
' file path. When no file exists there, it writes one from the currently detected hardware. It
' then parses the file into a new HardwareConfiguration, reconciles it with the detected hardware,
' and stores it in mConfig together with mTCPPort, mLatency, mServerInfo and the patch bay state.
' WriteConfiguration serializes a configuration together with the current mTCPPort, mLatency and
' mPatchBay, keeping one ".previous" copy of the file it replaces. GetNextBrSwitcherReference
' numbers newly found BrSwitcher devices, and ToClientConfiguration hands out mConfig.
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml
Imports System.Xml.XPath
Imports GaldeLio.Common5

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    ''' <summary>
    ''' Returns False if config is Nothing, if the parent directory cannot be created, or if the
    ''' final write throws. A failed backup is only logged and does not stop the write.
    ''' </summary>
    Private Function WriteConfiguration(profileName As String, ByRef config As HardwareConfiguration, ByRef Path As String) As Boolean

        ___BRDebug.EnterMethod()

        If (config Is Nothing) Then

            ___BRDebug.ExitMethod("Config is nothing")

            Return False

        End If

        Try

            ' CreateDirectory does nothing when the directory already exists, so this only matters
            ' for a first run or a deleted profile folder.
            System.IO.Directory.CreateDirectory(My.Computer.FileSystem.GetParentPath(Path))

        Catch ex As Exception

            ___BRDebug.ExitMethod("Create directory failed : " & ex.Message)

            Return False

        End Try

        Dim ConfigProfile As XElement = New XElement(XName.Get("galdeLio.HardwareService5", ""))

        ' Port and latency come from the server's fields, not from config, so callers must set
        ' mTCPPort and mLatency before writing.
        ConfigProfile.Add(New XElement(XName.Get("tcpPort", ""), mTCPPort.ToString()))
        ConfigProfile.Add(New XElement(XName.Get("latency", ""), mLatency.ToString()))

        Dim Devices As XElement = New XElement(XName.Get("devices", ""))

        ' Null devices and null lines are skipped. Enums are written as integers so the reader can
        ' parse them with Val and Enum.TryParse. Descriptions go in CDATA so any text survives.
        ' The element from GetAdditionalParametersXml sits inside each device, where the reader
        ' looks for "./additionalParameters". ActiveLow goes through Int, so True is stored as -1,
        ' which the reader accepts as any nonzero value.
        Devices.Add(From dev As DeviceBase In config.Devices
                    Where Not dev Is Nothing
                    Select
                    New XElement(XName.Get("device", ""),
                                 New XElement(XName.Get("deviceType", ""), CInt(dev.Type)),
                                 New XElement(XName.Get("deviceHandle", ""), dev.DeviceHandle),
                                 New XElement(XName.Get("deviceReference", ""), dev.DeviceReference),
                                 New XElement(XName.Get("description", ""), New XCData(dev.Description)),
                                 New XElement(XName.Get("availability", ""), CInt(dev.Availability)),
                                 dev.GetAdditionalParametersXml,
                                 New XElement(XName.Get("hardwareLines", ""),
                                 From line As Line In dev.Lines
                                    Where Not line Is Nothing
                                    Select
                                    New XElement(XName.Get("hardwareLine", ""),
                                                 New XElement(XName.Get("lineIndex", ""), line.LineIndex),
                                                 New XElement(XName.Get("lineType", ""), Int(line.LineType)),
                                                 New XElement(XName.Get("colour", ""), line.Color),
                                                 New XElement(XName.Get("activeLow", ""), Int(line.ActiveLow)),
                                                 New XElement(XName.Get("description", ""), New XCData(line.Description))
                                                 )
                                             )
                                         )
                                     )

        ConfigProfile.Add(Devices)
        ' The patch bay is placed after the devices. ReadConfiguration loads it only after the
        ' device list is built, because it needs that list.
        ConfigProfile.Add(mPatchBay.ToXElement)

        ' XElement.ToString emits no XML declaration, so the header is prepended by hand.
        Dim Header As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"

        Try

            ' The old backup is deleted first because CopyFile without an overwrite flag throws
            ' when the target exists. Only one previous version is ever kept.
            If (My.Computer.FileSystem.FileExists(Path)) Then

                Dim Backup As String = Path & ".previous"

                If (My.Computer.FileSystem.FileExists(Backup)) Then

                    My.Computer.FileSystem.DeleteFile(Backup)

                End If

                My.Computer.FileSystem.CopyFile(Path, Backup)

            End If

        Catch ex As Exception

            ___BRDebug.Append("Error creating backup of last config : " & ex.Message, DebugMode.Normal, DebugIndent.None)

        End Try

        Try

            ___BRDebug.Append("Writing config to " & Path, DebugMode.Normal, DebugIndent.None)

            ' WriteAllText replaces the whole file. Encoding.UTF8 also writes a byte order mark,
            ' which XDocument.Load accepts.
            System.IO.File.WriteAllText(Path, Header & Environment.NewLine & ConfigProfile.ToString, System.Text.Encoding.UTF8)

            ___BRDebug.ExitMethod()

            Return True

        Catch ex As Exception

            ___BRDebug.Append("Write configuration failed : " & ex.Message, DebugMode.Normal, DebugIndent.None)

            ___BRDebug.ExitMethod()

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns False on directory, load or root-node failures, or on any exception while building
    ''' devices. mConfig is assigned only after every device has been built and reconciled.
    ''' </summary>
    Private Function ReadConfiguration(profileName As String) As Boolean

        ___BRDebug.EnterMethod()

        ' The full path becomes <local files dir>\Hardware Service v5\<Hardware.ConfigFilename>,
        ' and the directory part is created first.
        Dim Path As String = ___BRGeneral.GetLocalFilesDirectory(profileName) & "\Hardware Service v5\"

        Try

            System.IO.Directory.CreateDirectory(Path)

        Catch ex As Exception

            ___BRDebug.ExitMethod("Create directory failed " & ex.Message)

            Return False

        End Try

        Path &= Hardware.ConfigFilename

        Dim DefaultConf As New HardwareConfiguration
        ' Detected hardware is gathered before the existence check. It serves both as the default
        ' file content and as the reference set for the availability reconciliation further down.
        Dim AllHW As HardwareConfiguration = GetAllHardware()

        If Not My.Computer.FileSystem.FileExists(Path) Then

            ___BRDebug.ExitMethod("File " & Path & " not found, creating default hardware config...")

            ' WriteConfiguration writes mTCPPort, so it is reset to the default here before the
            ' default file is written. mLatency is written with whatever value it currently holds.
            mTCPPort = Hardware.DefaultPort

            If Not WriteConfiguration(profileName, AllHW, Path) Then

                ___BRDebug.Append("Error writing default hardware config", DebugMode.Normal, DebugIndent.None)

                Return False

            End If

            'Continue reading default hardware config!

        End If

        Dim ConfigProfile As XDocument

        Try

            ' A missing default file now exists, so both paths load the same way.
            ConfigProfile = XDocument.Load(Path)

        Catch ex As Exception

            ___BRDebug.ExitMethod("Failed to load XML document : " & ex.Message)

            Return False

        End Try

        Dim XNode As XElement

        ' The root must be named exactly galdeLio.HardwareService5, otherwise the read fails.
        XNode = ConfigProfile.XPathSelectElement("galdeLio.HardwareService5")

        If (XNode Is Nothing) Then

            ___BRDebug.ExitMethod("Failed to read root node")

            Return False

        End If

        XNode = ConfigProfile.XPathSelectElement("galdeLio.HardwareService5/tcpPort")

        If (XNode IsNot Nothing) Then

            ' Val reads only the leading numeric part of the text, so "8000x" gives 8000 and "abc"
            ' gives 0. That value is then passed to Hardware.TCPPortRange.
            mTCPPort = Hardware.TCPPortRange(Val(XNode.Value))

        End If

        XNode = ConfigProfile.XPathSelectElement("galdeLio.HardwareService5/latency")

        If Not XNode Is Nothing Then

            ' The value goes through ToRange with bounds 50 and 1000 before it is narrowed to
            ' UShort. Without a latency element, mLatency keeps its previous value.
            mLatency = CUShort(ToRange(Val(XNode.Value), 50, 1000))

        End If

        Dim iphe As IPHostEntry = Dns.GetHostEntry(My.Computer.Name)

        ' This one ServerInfo instance is given to every device loaded from the file.
        mServerInfo = New ServerInfo(-1, iphe.HostName, My.Computer.Name, mTCPPort)

        Try

            Dim XDevices As IEnumerable(Of XElement) = ConfigProfile.XPathSelectElements("galdeLio.HardwareService5/devices/device")

            Dim DevCount As Integer = 0

            ' Each device starts from fixed defaults. An element missing deviceType,
            ' deviceReference or deviceHandle, or holding unparseable text in one of them, is
            ' skipped entirely.
            For Each XDev As XElement In XDevices

                Dim Dev As DeviceBase = Nothing
                Dim DevType As HardwareDeviceTypeEnum
                Dim DevHandle As Integer = -1
                Dim DevReference As Integer = -1
                Dim Availability As AvailabilityEnum = AvailabilityEnum.Missing
                Dim Description As String = ""

                XNode = XDev.XPathSelectElement("./deviceType")

                ' Val turns the text into a number, and that number is parsed as the enum.
                ' Enum.TryParse accepts any numeric string, including values that are not defined
                ' members.
                If XNode Is Nothing OrElse Not [Enum].TryParse(Of HardwareDeviceTypeEnum)(Val(XNode.Value), DevType) Then

                    Continue For

                End If

                XNode = XDev.XPathSelectElement("./deviceReference")

                If XNode Is Nothing OrElse Not Long.TryParse(XNode.Value, DevReference) Then

                    Continue For

                End If

                Dim XAvailability As XElement
                Dim ParsedAvailability As AvailabilityEnum

                XNode = XDev.XPathSelectElement("./availability")

                ' A missing or unreadable availability becomes Disabled, not the initial Missing.
                If XNode IsNot Nothing AndAlso [Enum].TryParse(Of AvailabilityEnum)(Val(XNode.Value), ParsedAvailability) Then

                    Availability = ParsedAvailability

                Else

                    Availability = AvailabilityEnum.Disabled

                End If

                XNode = XDev.XPathSelectElement("./deviceHandle")

                If XNode Is Nothing OrElse Not Long.TryParse(XNode.Value, DevHandle) Then

                    Continue For

                End If

                XNode = XDev.XPathSelectElement("./description")

                If Not XNode Is Nothing Then

                    Description = XNode.Value

                End If

                ' This variable holds the additionalParameters element and may be Nothing when the
                ' file has none.
                XAvailability = XDev.XPathSelectElement("./additionalParameters")

                ' Devices saved with type Disabled are dropped from the loaded configuration.
                Select Case DevType

                    Case HardwareDeviceTypeEnum.Disabled

                        Continue For

                    Case HardwareDeviceTypeEnum.VirtualNetwork

                        Dev = New VirtualNetworkDevice

                    Case HardwareDeviceTypeEnum.Joystick

                        Dev = New JoystickDevice

                    Case HardwareDeviceTypeEnum.RS232

                        Dev = New RS232Device

                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi

                        Dev = New DAQNaviDevice

                    Case HardwareDeviceTypeEnum.BmcmUsbPio

                        Dev = New BmcmUsbPioDevice

                    Case HardwareDeviceTypeEnum.KMTronic

                        Dev = New KMTronicDevice

                    Case HardwareDeviceTypeEnum.BrSwitcher

                        Dev = New BRSwitcherDevice

                    Case HardwareDeviceTypeEnum.AeqSendGpi

                        Dev = New SendAEQVirtualGPI

                    Case HardwareDeviceTypeEnum.AeqReceiveGpo

                        Dev = New ReceiveAEQVirtualGPO

                End Select

                Dev.Availability = Availability
                Dev.DeviceReference = DevReference
                Dev.DeviceHandle = DevHandle
                Dev.SetAdditionalParametersXml(XAvailability)
                Dev.Description = Description
                Dev.ServerInfo = mServerInfo
                DefaultConf.Devices.Add(Dev)

                ' A line whose lineType is missing or unparseable is ignored entirely. The other
                ' line fields are optional.
                Dim XLines As IEnumerable(Of XElement) = XDev.XPathSelectElements("./hardwareLines/hardwareLine")

                For Each XLine As XElement In XLines

                    Dim Line As New Line
                    Dim LineType As HardwareLineTypeEnum

                    XNode = XLine.XPathSelectElement("./lineType")

                    If XNode IsNot Nothing AndAlso [Enum].TryParse(Of HardwareLineTypeEnum)(Val(XNode.Value), LineType) Then

                        Line.LineType = LineType

                        XNode = XLine.XPathSelectElement("./activeLow")

                        If Not XNode Is Nothing Then

                            ' Any nonzero value counts as active low, matching the -1 that
                            ' WriteConfiguration writes for True.
                            Line.ActiveLow = (Val(XNode.Value) <> 0)

                        Else

                            Line.ActiveLow = False

                        End If

                        XNode = XLine.XPathSelectElement("./description")

                        If Not XNode Is Nothing Then

                            Line.Description = XNode.Value

                        End If

                        XNode = XLine.XPathSelectElement("./colour")

                        If Not XNode Is Nothing Then

                            Line.Color = CInt(Val(XNode.Value))

                        End If

                        XNode = XLine.XPathSelectElement("./lineIndex")

                        If Not XNode Is Nothing Then

                            Line.LineIndex = XNode.Value

                        End If

                        ' Lines are keyed by LineIndex. If a line with the same index is already
                        ' in Dev.Lines, it is replaced in place and no count changes. For example,
                        ' two hardwareLine entries with index 2 leave one line (the second), while
                        ' the input and output counts reflect the first line's type.
                        Dim LineSet As Boolean = False

                        For LineN As Integer = 0 To Dev.Lines.Count - 1

                            If Dev.Lines(LineN).LineIndex = Line.LineIndex Then

                                Dev.Lines(LineN) = Line
                                LineSet = True
                                Exit For

                            End If

                        Next

                        If Not LineSet Then

                            Dev.Lines.Add(Line)

                            Select Case Line.LineType

                                Case HardwareLineTypeEnum.Input

                                    Dev.InputLineCount += 1

                                Case HardwareLineTypeEnum.Output

                                    Dev.OutputLineCount += 1

                            End Select

                        End If

                    End If

                Next

                ' Only devices that pass validation are counted, and reading stops once
                ' Hardware.MaxDevices of them have been loaded.
                DevCount += 1

                'LoadConfig max limit
                If DevCount = Hardware.MaxDevices Then Exit For

            Next

            ' For these physical types, a configured device with no detected match by
            ' DeviceReference is marked Missing. One that is detected again but was saved as
            ' Missing comes back as Disabled, not enabled. Other types keep the availability read
            ' from the file.
            For Each DefaultDev As DeviceBase In DefaultConf.Devices

                Select Case DefaultDev.Type

                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi, HardwareDeviceTypeEnum.BmcmUsbPio, HardwareDeviceTypeEnum.BrSwitcher, HardwareDeviceTypeEnum.Joystick

                        If AllHW.Devices.Where(Function(d) d.DeviceReference = DefaultDev.DeviceReference).FirstOrDefault Is Nothing Then

                            DefaultDev.Availability = AvailabilityEnum.Missing

                        ElseIf DefaultDev.Availability = AvailabilityEnum.Missing Then

                            DefaultDev.Availability = AvailabilityEnum.Disabled

                        End If

                    Case HardwareDeviceTypeEnum.AeqReceiveGpo 'Aeq Virtual GPIs
                        'Nothing to do - availability defined in config

                    Case HardwareDeviceTypeEnum.AeqSendGpi 'AEQ Virtual GPOs
                        'Nothing to do - availability defined in config

                End Select

            Next

            ' Detected devices whose DeviceReference is not yet in the configuration are appended.
            ' Virtual and AEQ types come only from the file.
            For Each HwDevice As DeviceBase In AllHW.Devices


                Select Case HwDevice.Type

                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi, HardwareDeviceTypeEnum.BmcmUsbPio, HardwareDeviceTypeEnum.Joystick, HardwareDeviceTypeEnum.KMTronic, HardwareDeviceTypeEnum.RS232

                        If DefaultConf.Devices.Where(Function(d) d.DeviceReference = HwDevice.DeviceReference).FirstOrDefault() Is Nothing Then

                            'New hardware.
                            DefaultConf.Devices.Add(HwDevice)

                        End If

                    ' A newly detected BrSwitcher gets its reference renumbered above every
                    ' configured BrSwitcher before it is added.
                    Case HardwareDeviceTypeEnum.BrSwitcher

                        'Look for BrSwitcher device
                        If DefaultConf.Devices.Where(Function(d) d.DeviceReference = HwDevice.DeviceReference).FirstOrDefault Is Nothing Then

                            'New hardware. Determine device id number to add it to list.
                            Dim vDevRef As Integer = GetNextBrSwitcherReference(DefaultConf)

                            HwDevice.DeviceReference = vDevRef
                            DefaultConf.Devices.Add(HwDevice)

                        End If

                    Case HardwareDeviceTypeEnum.AeqReceiveGpo, HardwareDeviceTypeEnum.AeqSendGpi, HardwareDeviceTypeEnum.VirtualNetwork

                        'Don't care. These are dealt with from config only

                End Select

            Next

            ' If anything above throws, this assignment is skipped and mConfig keeps its old
            ' value. mTCPPort, mLatency and mServerInfo have already been updated by then. The
            ' patch bay is loaded against the new device list, and a missing patchBay element is
            ' passed on as Nothing.
            mConfig = DefaultConf

            'Read patchbay
            mPatchBay.LoadFromXElement(ConfigProfile.XPathSelectElement("galdeLio.HardwareService5/patchBay"), mConfig.Devices)

            ReadConfiguration = True

        Catch ex As Exception

            ___BRDebug.Append("Error reading configuration: " & ex.Message, DebugMode.Normal, DebugIndent.None)

            ReadConfiguration = False

        End Try

        ___BRDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Returns one more than the larger of 699 and the highest BrSwitcher reference in config,
    ''' ignoring null entries. With no BrSwitchers, or only references such as 3, it returns 700.
    ''' With references 702 and 705, it returns 706.
    ''' </summary>
    Private Function GetNextBrSwitcherReference(config As HardwareConfiguration) As Integer

        Dim vReference As Integer = 699

        'Look for BrSwitcher device
        For Each dev As DeviceBase In config.Devices.Where(Function(d As DeviceBase) d IsNot Nothing AndAlso d.Type = HardwareDeviceTypeEnum.BrSwitcher)

            If dev.DeviceReference > vReference Then vReference = dev.DeviceReference

        Next

        'Return increment to just above compatibility range
        Return vReference + 1

    End Function

    ''' <summary>
    ''' Returns the same mConfig instance, not a copy, so callers share the live configuration
    ''' object.
    ''' </summary>
    Private Function ToClientConfiguration() As HardwareConfiguration

        ___BRDebug.EnterMethod()

        Dim clientConfig As HardwareConfiguration

        clientConfig = mConfig

        ___BRDebug.ExitMethod()

        Return clientConfig

    End Function

End Class

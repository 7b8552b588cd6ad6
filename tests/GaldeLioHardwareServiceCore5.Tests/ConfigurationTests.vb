''' <summary>
''' 002-9: the configuration file, merged with the hardware found, its .previous backup, and
''' SetHardwareConfig.
''' </summary>
Public Class ConfigurationTests

    Private Shared Function DevicesInFile(path As String) As String()
        Return XDocument.Load(path).Root.Element("devices").Elements("device").
            Select(Function(d) $"{d.Element("deviceReference").Value}:{CType(CInt(d.Element("availability").Value), AvailabilityEnum)}").ToArray()
    End Function

    <Fact>
    Public Sub WithoutAFileTheDetectedHardwareIsWrittenDisabled()
        Using service As New TestService
            ' The default file takes the default port, which may be in use: only the file is looked at.
            service.Server.StartServer(service.Profile, New RemoteEndpointBehavior)
            service.Server.StopServer()

            Assert.Equal({"0:Disabled", "100:Disabled", "600:Disabled", "700:Disabled"}, DevicesInFile(service.ConfigPath))
            Assert.Equal(CStr(Hardware.DefaultPort), XDocument.Load(service.ConfigPath).Root.Element("tcpPort").Value)
            Assert.False(IO.File.Exists(service.ConfigPath & ".previous"))
        End Using
    End Sub

    ''' <summary>
    ''' A stored physical device that is not found becomes Missing, a Missing one that is found
    ''' again Disabled, and hardware found that is not stored is added.
    ''' </summary>
    <Fact>
    Public Sub TheStoredDevicesAreMergedWithTheHardwareFound()
        Dim missingBmcm = TestService.Device(HardwareDeviceTypeEnum.BmcmUsbPio, 600, parameters:=New XElement("additionalParameters", New XElement("deviceIdOrSerial", 0)))
        missingBmcm.Element("availability").Value = CInt(AvailabilityEnum.Missing).ToString()
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.Device(HardwareDeviceTypeEnum.Joystick, 100),
                                                      TestService.Device(HardwareDeviceTypeEnum.AdvantechDAQNavi, 5, handle:=5), missingBmcm}).Start()
            Dim client = service.Connect()
            Dim devices = client.Channel.QueryHardware2().Devices

            Assert.Equal({"1:Enabled", "100:Enabled", "5:Missing", "600:Disabled", "0:Disabled", "700:Disabled"},
                         devices.Select(Function(d) $"{d.DeviceReference}:{d.Availability}"))
        End Using
    End Sub

    ''' <summary>
    ''' The configuration tools on the service's computer send a new configuration: it is written,
    ''' the old file kept as .previous, and the devices reopened.
    ''' </summary>
    <Fact>
    Public Sub ALocalClientSetsTheConfiguration()
        Using service = New TestService().WithConfig({TestService.Vnd(1)}).Start()
            Dim before As String = IO.File.ReadAllText(service.ConfigPath)
            Dim ownAddress As IPAddress = Dns.GetHostEntry(Environment.MachineName).AddressList.First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
            Dim editor As New TestClient(service.Port, ownAddress)
            Dim config = editor.Channel.QueryHardware2()
            Dim vnd = DirectCast(config.Devices.First(Function(d) d.DeviceReference = 1), VirtualNetworkDevice)
            Dim vndPort As Integer = TestService.FreePort()
            vnd.TcpListenEnabled = True
            vnd.TcpListenPort = vndPort
            vnd.Description = "Studio lights"

            Assert.Equal(HardwareReturnCodeEnum.OK, editor.Channel.SetHardwareConfig(config))
            editor.Dispose()

            Assert.Equal(before, IO.File.ReadAllText(service.ConfigPath & ".previous"))
            Dim written = XDocument.Load(service.ConfigPath).Root.Element("devices").Elements("device").First()
            Assert.Equal("Studio lights", written.Element("description").Value)
            Assert.Equal(CStr(vndPort), written.Element("additionalParameters").Element("tcpListenPort").Value)
            Using peer = TextPeer.ConnectTo(vndPort)
                Dim client = service.Connect()
                client.SetLine(1, 2, HardwareLineStateEnum.Set)
                Assert.True(peer.WaitFor("HWLINE {2} ON"))
            End Using
        End Using
    End Sub

End Class

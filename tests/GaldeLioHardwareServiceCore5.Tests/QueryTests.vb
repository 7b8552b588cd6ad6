''' <summary>
''' 002-3: the hardware queries.
''' </summary>
Public Class QueryTests

    <Fact>
    Public Sub QueriesReturnTheConfiguredAndTheDetectedDevices()
        ' A LAN KMTronic with no board listening on its destination port; it is still configured
        ' and enabled, as GetAvailableHardware shows below.
        Dim kmtronic = TestService.Device(HardwareDeviceTypeEnum.KMTronic, 500, parameters:=New XElement("additionalParameters",
            New XElement("deviceType", 1), New XElement("portName", ""), New XElement("lanIpAddress", "127.0.0.1"),
            New XElement("lanUdpSourcePort", TestService.FreePort(SocketType.Dgram)), New XElement("lanUdpDestinationPort", TestService.FreePort(SocketType.Dgram))))
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 2),
                                                      kmtronic, TestService.SetAvailabilityOf(TestService.Vnd(3), False)}).Start()
            Dim client = service.Connect()

            ' The AEQ receiver is a later kind of device, which only QueryHardware2 returns.
            Dim first = client.Channel.QueryHardware()
            Assert.Equal(HardwareReturnCodeEnum.OK, first.Status)
            Assert.Equal({1, 500, 3, 0, 100, 600, 700}, first.Devices.Select(Function(d) d.DeviceReference))
            Assert.IsType(Of KMTronicDevice)(first.Devices(1))
            Assert.Equal({1, 2, 500, 3, 0, 100, 600, 700}, client.Channel.QueryHardware2().Devices.Select(Function(d) d.DeviceReference))
            ' A VND has 100 lines.
            Assert.Equal(100, client.Channel.QueryHardware2().Devices(0).Lines.Count)

            Assert.Equal({1, 2, 500}, client.Channel.GetAvailableHardware().Devices.Select(Function(d) d.DeviceReference))

            ' The stand-ins of the DAQ card, the joystick, the USB-PIO module and the BR switcher.
            Dim detected = client.Channel.GetAllHardware().Devices
            Assert.Equal({0, 100, 600, 700}, detected.Select(Function(d) d.DeviceReference))
            Assert.All(detected, Sub(d) Assert.Equal(AvailabilityEnum.Disabled, d.Availability))
            ' detected(0) is reference 0 with 16 lines, and detected(1) is reference 100 with 22
            ' lines.
            Assert.Equal(16, detected(0).Lines.Count)
            Assert.Equal(22, detected(1).Lines.Count)
            Assert.Single(client.Channel.GetAvailableDaqDevices())
            Assert.Single(client.Channel.GetAvailableJoystickDevices())
            Assert.Single(client.Channel.GetAvailableBmcUsbDevices())
            Assert.Equal("BRS-STANDIN-0001", DirectCast(client.Channel.GetAvailableBrSwitcherDevices().Single(), BRSwitcherDevice).SerialNumber)
            ' There is one serial or KMTronic USB candidate per serial port name on the host, so
            ' these counts follow the machine the test runs on.
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length, client.Channel.GetAvailableSerialDevices().Count)
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length, client.Channel.GetAvailableKMTronicDevices().Count)
            ' The reported version is the server assembly's version.
            Assert.Equal(GetType(HardwareServer).Assembly.GetName().Version, client.Channel.GetVersion())
        End Using
    End Sub

End Class

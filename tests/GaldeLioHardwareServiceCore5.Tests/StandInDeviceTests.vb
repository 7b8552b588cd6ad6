''' <summary>
''' 002-13: the devices that run here on stand-ins (the DAQNavi card, the bmcm USB-PIO module, the
''' BR switcher, the joystick) found and driven, and the RS232 control lines.
''' </summary>
Public Class StandInDeviceTests

    ''' <summary>
    ''' The stand-in card and module wire each output to the input of the same number, so an
    ''' output that is set reads back on the (active-low) input.
    ''' </summary>
    <Theory>
    <InlineData(HardwareDeviceTypeEnum.AdvantechDAQNavi, 0)>
    <InlineData(HardwareDeviceTypeEnum.BmcmUsbPio, 600)>
    Public Sub DigitalOutputsAreWrittenAndInputsRead(type As HardwareDeviceTypeEnum, reference As Integer)
        Using service = New TestService().WithConfig({}).Start()
            ' Enable the hardware found, as the configuration tools do.
            Dim config As HardwareConfiguration = service.Server.GetAllHardware()
            config.Devices.ForEach(Sub(d) d.Availability = If(d.DeviceReference = reference, AvailabilityEnum.Enabled, AvailabilityEnum.Disabled))
            Assert.Equal(HardwareReturnCodeEnum.OK, service.Server.SetHardwareConfig(config))
            Dim client = service.Connect()
            Assert.True(TestService.WaitUntil(Function() client.LineState(reference, 2) = HardwareLineStateEnum.Clear))

            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(reference, 10, HardwareLineStateEnum.Set))
            Assert.NotNull(client.NextEvent(reference, 2, isOn:=True))
            Assert.Equal(HardwareLineStateEnum.Clear, client.LineState(reference, 1))
            If type = HardwareDeviceTypeEnum.AdvantechDAQNavi Then
                ' The card's outputs are on handle 0; no card has handle 1.
                Assert.True(DaqNaviDevices.GetOutputDevicePresent(0))
                Assert.False(DaqNaviDevices.GetOutputDevicePresent(1))
            End If
        End Using
    End Sub

    <Fact>
    Public Sub TheSwitcherIsWrittenAndTheJoystickRead()
        Using service = New TestService().WithConfig({}).Start()
            Dim config As HardwareConfiguration = service.Server.GetAllHardware()
            config.Devices.ForEach(Sub(d) d.Availability = If(d.DeviceReference >= 100, AvailabilityEnum.Enabled, AvailabilityEnum.Disabled))
            Assert.Equal(HardwareReturnCodeEnum.OK, service.Server.SetHardwareConfig(config))
            Dim client = service.Connect()

            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(700, 3, HardwareLineStateEnum.Set))
            Assert.True(TestService.WaitUntil(Function() BRSwitcher.SwitcherApi.Device.Outputs = 4))

            ' The stand-in joystick is at rest: every button, hat and axis line reads Clear.
            Assert.True(TestService.WaitUntil(Function() Enumerable.Range(1, 22).All(Function(i) client.LineState(100, i) = HardwareLineStateEnum.Clear)))
            ' A button pressed and the X axis pushed to its low end reach the client as their lines going on.
            Try
                Winmm.NativeMethods.SetButton(2, True)
                Winmm.NativeMethods.SetPosition(x:=0)
                Assert.NotNull(client.NextEvent(100, 2, isOn:=True))
                Assert.NotNull(client.NextEvent(100, 21, isOn:=True))
                Assert.Equal(HardwareLineStateEnum.Clear, client.LineState(100, 22))
            Finally
                Winmm.NativeMethods.SetButton(2, False)
                Winmm.NativeMethods.SetPosition()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A serial port that cannot be opened leaves the device's lines as they are.
    ''' </summary>
    <Fact>
    Public Sub AnRS232DeviceWithoutItsPortStaysQuiet()
        Dim rs232 = TestService.Device(HardwareDeviceTypeEnum.RS232, 401, parameters:=New XElement("additionalParameters", New XElement("portName", "/dev/no-such-port")))
        Using service = New TestService().WithConfig({rs232}).Start()
            Dim client = service.Connect()
            Dim device = DirectCast(client.Channel.QueryHardware().Devices.Single(Function(d) d.DeviceReference = 401), RS232Device)
            Assert.Equal("/dev/no-such-port", device.PortName)
            Assert.Equal(HardwareReturnCodeEnum.OK, client.SetLine(401, 4, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareLineStateEnum.Invalid, client.LineState(401, 1))
        End Using
    End Sub

End Class

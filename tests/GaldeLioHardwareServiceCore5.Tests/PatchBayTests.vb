''' <summary>
''' 002-8: the patch bay routes line changes from one device to another; it is read, set and kept
''' in the configuration file.
''' </summary>
Public Class PatchBayTests

    <Fact>
    Public Sub InputChangesAreRoutedOneWayAndTwoWay()
        Dim port1 As Integer = TestService.FreePort()
        Dim port2 As Integer = TestService.FreePort()
        Dim links As New XElement("patchBay",
                                  TestService.Link(3, 7, 2, 5),
                                  TestService.Link(1, 4, 2, 6, PatchBayLink.DirectionEnum.TwoWay))
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=port1), TestService.Vnd(2, tcpListenPort:=port2),
                                                      TestService.Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 3)}, links).Start(),
              peer1 = TextPeer.ConnectTo(port1), peer2 = TextPeer.ConnectTo(port2)

            TextPeer.SendUdp(2001, Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({7, 1}).ToArray())
            Assert.True(peer2.WaitFor("HWLINE {5} ON"))

            peer1.Send("HWLINE {4} ON" & vbCr)
            Assert.True(peer2.WaitFor("HWLINE {6} ON"))
            peer2.Send("HWLINE {6} OFF" & vbCr)
            Assert.True(peer1.WaitFor("HWLINE {4} OFF"))
        End Using
    End Sub

    ''' <summary>
    ''' A pulse is copied with its end, and lengthening it lengthens the patched pulse too.
    ''' </summary>
    <Fact>
    Public Sub APatchedPulseEndsWithItsSource()
        Dim port2 As Integer = TestService.FreePort()
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.Vnd(2, tcpListenPort:=port2)},
                                                     New XElement("patchBay", TestService.Link(1, 8, 2, 9))).Start(),
              peer2 = TextPeer.ConnectTo(port2)
            Dim client = service.Connect()
            Dim pulse As Stopwatch = Stopwatch.StartNew()
            client.SetLine(1, 8, HardwareLineStateEnum.Pulse, 600)
            Assert.True(peer2.WaitFor("HWLINE {9} ON"))
            Thread.Sleep(200)
            ' The pulse is restarted after at least 200 ms, so the source ends about 200 + 1200 =
            ' 1400 ms after the stopwatch started. If the patched pulse kept its first end, it
            ' would go off near 600 ms and fail the lower bound of 1300.
            client.SetLine(1, 8, HardwareLineStateEnum.Pulse, 1200)

            Assert.True(peer2.WaitFor("HWLINE {9} OFF"))
            Assert.InRange(pulse.ElapsedMilliseconds, 1300, 4000)
        End Using
    End Sub

    ''' <summary>
    ''' A configuration that a client sets may hold an empty entry: input changes are still
    ''' patched, and the configuration can be set again.
    ''' </summary>
    <Fact>
    Public Sub AnEmptyEntryInASetConfigurationIsPassedOver()
        Dim port1 As Integer = TestService.FreePort()
        Dim port2 As Integer = TestService.FreePort()
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.Vnd(2)}, New XElement("patchBay", TestService.Link(1, 8, 2, 9))).Start()
            ' QueryHardware returns the running configuration; the VNDs are given TCP ports here
            ' so that peers can connect once it is set.
            Dim config As HardwareConfiguration = service.Connect().Channel.QueryHardware()
            For Each device As VirtualNetworkDevice In config.Devices.OfType(Of VirtualNetworkDevice)
                device.TcpListenEnabled = True
                device.TcpListenPort = If(device.DeviceReference = 1, port1, port2)
            Next
            ' A Nothing entry at the head of the device list is the case under test;
            ' SetHardwareConfig has to pass over it rather than fail.
            config.Devices.Insert(0, Nothing)
            Assert.Equal(HardwareReturnCodeEnum.OK, service.Server.SetHardwareConfig(config))
            Using peer1 = TextPeer.ConnectTo(port1), peer2 = TextPeer.ConnectTo(port2)
                peer1.Send("HWLINE {8} ON" & vbCr)
                Assert.True(peer2.WaitFor("HWLINE {9} ON"))
            End Using
            ' Setting the same list again, still holding Nothing, must also succeed.
            Assert.Equal(HardwareReturnCodeEnum.OK, service.Server.SetHardwareConfig(config))
        End Using
    End Sub

    <Fact>
    Public Sub ThePatchBayIsReadSetAndKept()
        Dim links As New XElement("patchBay", TestService.Link(1, 1, 2, 2), TestService.Link(1, 3, 9, 1), TestService.Link(1, 101, 2, 1))
        Using service = New TestService().WithConfig({TestService.Vnd(1), TestService.Vnd(2)}, links).Start()
            Dim client = service.Connect()
            Dim read As PatchBay = Nothing

            ' Links to a device or line that is not configured are dropped.
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.GetPatchBayConfiguration(read))
            Assert.Equal({"1/1>2/2"}, read.Links.Select(AddressOf Describe))

            Dim changed As New PatchBay
            changed.Links.Add(New PatchBayLink With {.Device1Reference = 2, .Line1Reference = 4, .Device2Reference = 1, .Line2Reference = 5,
                                                     .Direction = PatchBayLink.DirectionEnum.TwoWay})
            ' The whole patch bay is replaced by this one two-way link.
            Assert.Equal(HardwareReturnCodeEnum.OK, service.Server.SetPatchBayConfiguration(changed))

            ' A new server reads the configuration file again, so the link read back afterwards
            ' must have been saved by SetPatchBayConfiguration.
            service.Stop()
            service.Server = New HardwareServer
            service.Start()
            client = service.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.GetPatchBayConfiguration(read))
            Assert.Equal({"2/4<>1/5"}, read.Links.Select(AddressOf Describe))
        End Using
    End Sub

    ''' <summary>
    ''' Renders a link as device/line, then &gt; for one way or &lt;&gt; for two way, then the other
    ''' end; for example 2/4&lt;&gt;1/5.
    ''' </summary>
    Private Shared Function Describe(link As PatchBayLink) As String
        Return $"{link.Device1Reference}/{link.Line1Reference}{If(link.Direction = PatchBayLink.DirectionEnum.TwoWay, "<>", ">")}{link.Device2Reference}/{link.Line2Reference}"
    End Function

End Class

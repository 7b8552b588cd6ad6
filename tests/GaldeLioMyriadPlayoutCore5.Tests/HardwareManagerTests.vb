''' <summary>
''' The hardware manager as the playout uses it, against a Hardware Service on loopback
''' with a Virtual Network Device (device 1) whose lines a TCP peer sets and reads.
''' </summary>
Public Class HardwareManagerTests

    ''' <summary>
    ''' A manager started as the playout starts it, on device 1 of the service: a player's play on
    ''' line 12 and a QAE status lamp on line 31.
    ''' </summary>
    Private Shared Function StartManager(service As TestService) As HardwareManager
        ' There is one connection, under key 0, to the test service on loopback, for device
        ' reference 1 (the VND).
        Dim connections As New Dictionary(Of Integer, HardwareManagerBase.DeviceConnection) From {
            {0, New HardwareManagerBase.DeviceConnection With {.ServerAddress = "127.0.0.1", .ServerPort = service.Port, .DeviceReference = 1, .Description = "VND"}}}
        Dim assignments As New ObservableCollection(Of HardwareManagerBase.LineAssignment) From {
            New HardwareManagerBase.LineAssignment(New PlayerControl(PlayerControl.ActionEnum.PlayStop, 1)) With {.Address = New HardwareManagerBase.LineAddress(0, 12)},
            New HardwareManagerBase.LineAssignment(New QaeStatus(QaeStatus.DisplayEnum.Status, -1)) With {.Address = New HardwareManagerBase.LineAddress(0, 31)}}
        Dim manager As New HardwareManager
        ' .Result blocks until the start completes, and a False result fails the test.
        Assert.True(manager.StartHardwareManagerAsync(connections, assignments, "Playout tests", True).Result)
        Return manager
    End Function

    <Fact>
    Public Sub ALineSetOnTheDeviceReachesTheManagerForItsAssignment()
        Dim vndPort As Integer = TestService.FreePort()
        ' The VND listens on its own free port, which the peer connects to; the manager uses
        ' service.Port instead.
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort)}).Start(), peer = TextPeer.ConnectTo(vndPort)
            Dim manager = StartManager(service)
            Try
                ' Line events arrive on another thread, so they are queued and the test waits up
                ' to TestService.Wait for them.
                Dim events As New BlockingCollection(Of Tuple(Of HardwareManagerBase.LineAssignment, HardwareEvent))
                AddHandler manager.LineEvent, Sub(sender, line, ev) events.Add(Tuple.Create(line, ev))
                peer.Send("HWLINE {12} ON" & vbCr)
                Dim received As Tuple(Of HardwareManagerBase.LineAssignment, HardwareEvent) = Nothing
                Assert.True(events.TryTake(received, TestService.Wait))
                ' Assert.Same requires the event to carry the very assignment object held in
                ' LineAssignments.
                Assert.Same(manager.LineAssignments(0), received.Item1)
                Assert.True(received.Item2.IsOn)
            Finally
                manager.StopHardwareManager()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AStatusLampSetByTheManagerChangesTheDeviceOutputLine()
        Dim vndPort As Integer = TestService.FreePort()
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort)}).Start(), peer = TextPeer.ConnectTo(vndPort)
            Dim manager = StartManager(service)
            Try
                Assert.True(manager.SetHardwareLine(manager.LineAssignments(1).Address, HardwareLineStateEnum.HasAction, TimeSpan.FromSeconds(1), "test"))
                Assert.True(peer.WaitFor("HWLINE {31} ON"))
            Finally
                manager.StopHardwareManager()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheManagerReconnectsAfterTheServiceRestarts()
        Dim vndPort As Integer = TestService.FreePort()
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=vndPort)}).Start()
            Dim manager = StartManager(service)
            Try
                service.Stop()
                ' A new HardwareServer replaces the stopped one, so the manager's old connection
                ' cannot simply resume.
                service.Server = New HardwareServer
                service.Start()
                Using peer = TextPeer.ConnectTo(vndPort)
                    Dim lamp = manager.LineAssignments(1).Address
                    ' The call is retried for up to 20 s because it may return False until the
                    ' manager has connected again.
                    Assert.True(TestService.WaitUntil(Function() manager.SetHardwareLine(lamp, HardwareLineStateEnum.HasAction, TimeSpan.FromSeconds(1), "test"), TimeSpan.FromSeconds(20)))
                    Assert.True(peer.WaitFor("HWLINE {31} ON"))
                End Using
            Finally
                manager.StopHardwareManager()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheDevicesOfAServiceAreListedAndAnUnreachableServiceGivesNone()
        Using service = New TestService().WithConfig({TestService.Vnd(1, tcpListenPort:=TestService.FreePort())}).Start()
            ' QueryDevices lists the service's devices, and device reference 1 must be among them.
            Dim devices = HardwareManagerBase.ServerConnection.QueryDevices("127.0.0.1", service.Port)
            Assert.Contains(devices, Function(d) d.DeviceReference = 1)
        End Using
        ' A free port has no service behind it, and the query returns Nothing rather than an empty
        ' list.
        Assert.Null(HardwareManagerBase.ServerConnection.QueryDevices("127.0.0.1", TestService.FreePort()))
    End Sub

End Class

''' <summary>
''' 002-1: the service starts (configuration, devices, poll thread, WCF host) and stops cleanly.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' The host program, run in a terminal as its users run it and stopped with Ctrl+C.
    ''' </summary>
    <Fact>
    Public Sub HostProgramServesUntilCtrlC()
        ' Start is not called, so the host program started below is the only thing serving this
        ' profile.
        Using service As New TestService
            service.WithConfig({TestService.Vnd(1)})
            Dim host As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GaldeLioHardwareService5.exe")
            ' script runs mono in a new pseudo-terminal: -q keeps it quiet, -f flushes output at
            ' once, -e returns the child's exit code, -c gives the command, and /dev/null takes
            ' the typescript. The terminal is what lets Ctrl+C reach the program as an interrupt.
            Dim start As New ProcessStartInfo("script", $"-qfec ""exec mono '{host}' {service.Profile}"" /dev/null") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            start.EnvironmentVariables("TERM") = "xterm"
            Dim output As New StringBuilder
            Using program As Process = Process.Start(start)
                AddHandler program.OutputDataReceived, Sub(s, e)
                                                           ' OutputDataReceived is raised on another thread, so
                                                           ' appends are made under a lock.
                                                           SyncLock output
                                                               output.AppendLine(e.Data)
                                                           End SyncLock
                                                       End Sub
                program.BeginOutputReadLine()
                ' The program prints started once it is serving; 20 seconds allow for start-up,
                ' and the output so far is shown if the wait fails.
                Assert.True(TestService.WaitUntil(Function() output.ToString().Contains("started"), TimeSpan.FromSeconds(20)), output.ToString())

                Dim client = service.Connect()
                Assert.Equal(HardwareReturnCodeEnum.OK, client.Channel.Ping(client.Handle))

                ' Character 3 is Ctrl+C, which the terminal turns into an interrupt for the
                ' program.
                program.StandardInput.Write(ChrW(3))
                program.StandardInput.Flush()
                Assert.True(program.WaitForExit(15000), output.ToString())
                ' Because of script -e, this is the host's own exit code, so 0 means it stopped
                ' without error.
                Assert.Equal(0, program.ExitCode)
                ' Stopping the host tells the registered client that the service has ended.
                Assert.True(client.Terminated.Wait(TestService.Wait))
                Assert.Contains("stopped", output.ToString())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StopTellsClientsAndClosesTheHost()
        Using service As New TestService
            ' A disabled device is never opened, and closing it must not end the stop early.
            service.WithConfig({TestService.Vnd(1, tcpListenPort:=TestService.FreePort()),
                                TestService.Device(HardwareDeviceTypeEnum.VirtualNetwork, 2, enabled:=False),
                                TestService.Device(HardwareDeviceTypeEnum.AeqReceiveGpo, 3, enabled:=False)}).Start()
            Dim client = service.Connect()

            Assert.True(service.Server.StopServer())

            Assert.True(client.Terminated.Wait(TestService.Wait))
            Using probe As New TcpClient
                ' Once the host is closed, nothing listens on its port, so the connection is
                ' refused.
                Assert.ThrowsAny(Of SocketException)(Sub() probe.Connect(IPAddress.Loopback, service.Port))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StartFailsWhenTheConfigurationCannotBeRead()
        Using service As New TestService
            ' On Unix, GetDirectoryName does not split at backslashes, so they are turned into
            ' slashes before the folder is created.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(service.ConfigPath.Replace("\", "/")))
            IO.File.WriteAllText(service.ConfigPath, "<notTheConfiguration/>")
            ' A file whose root is not the configuration makes StartServer return False; an
            ' exception would fail the test instead.
            Assert.False(service.Server.StartServer(service.Profile, New RemoteEndpointBehavior))
        End Using
    End Sub

End Class

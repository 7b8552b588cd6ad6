Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Commands

''' <summary>
''' 006's command processor runs scripts through its executioner, with 006's Application (on the WPF
''' stand-in) as My.Application; it lists its commands and answers on its TCP port.
''' </summary>
Public Class CommandProcessorTests

    Private Shared ReadOnly App As Object

    Shared Sub New()
        ' The processor reads the registry, which must be the test run's own.
        LicensingTestSetup.UseTestRegistry()
        App = New Application()
    End Sub
    ''' <summary>
    ''' Distinct drops enum members that share a value, so each value is named once. Its ToString
    ''' name is the text that the help, the macro files and the TCP answer are checked against.
    ''' </summary>
    Private Shared ReadOnly Areas As String() = [Enum].GetValues(GetType(AreaEnum)).Cast(Of AreaEnum)().Distinct().Select(Function(a) a.ToString()).ToArray()

    Private Shared Function Run(script As String) As PerformResult
        ' Reading App fails the test at once if the shared constructor could not create the
        ' Application that the commands rely on.
        Assert.NotNull(App)
        Return New Executioner(New Processor()).PerformCommandInternal(script, "", ProcessorBase.CommandSourceEnum.Inline, 0, True)
    End Function

    <Fact>
    Public Sub AScriptWithAnIfRunsTheBranchItsConditionPicks()
        ' The condition adds 2 and 3 to get 5, and 5>=5 holds, so the #IF branch runs.
        ' Commands.Return then ends the script, and the result is Exit with the value "big".
        Dim script = "REM pick by sum" & vbCrLf & "#IF {Number.Add(2,3)>=5}" & vbCrLf & "Commands.Return(big)" & vbCrLf & "#ELSE" & vbCrLf & "Commands.Return(small)" & vbCrLf & "#END"
        Dim r = Run(script)
        Assert.Equal(PerformResult.ResultEnum.Exit, r.Result)
        Assert.Equal("big", r.ReturnValue)
        ' With the condition changed to 5>5 it is false, so the #ELSE branch returns "small"
        ' instead.
        Assert.Equal("small", Run(script.Replace(">=5", ">5")).ReturnValue)
        ' An #IF with no #END to close it makes the whole script fail as InvalidIf, before any of
        ' its lines give a result.
        Assert.Equal(PerformResult.ResultEnum.InvalidIf, Run("#IF {1=1}" & vbCr & "Number.Add(1,2)").Result)
    End Sub

    <Fact>
    Public Sub TheHelpAndTheMacroListNameEveryArea()
        Dim help = Processor.GetAvailableCommandsText()
        For Each area In Areas
            Assert.Contains($"'{area}' Commands:", help)
        Next
        ' A fresh random profile name gives a local file folder that no earlier run has made. App
        ' is an Object, so the assignment binds late.
        Dim settings As New GaldeLio.Common5.SharedSettings With {.ProfileName = Guid.NewGuid().ToString("N")}
        App.SharedSettings = settings
        ' The profile's local file folder is new: the list makes it.
        Dim folder = settings.MyriadLocalFileDirectory
        Try
            App.DisplayAvailableMacroCommands()
            ' The text file written for the macro list must match the help text character for
            ' character.
            Assert.Equal(help, IO.File.ReadAllText(IO.Path.Combine(folder, "Myriadv5Commands.txt")))
            Dim html = IO.File.ReadAllText(IO.Path.Combine(folder, "Myriadv5Commands.html"))
            ' The HTML only has to show each area as a dotted prefix, such as "Number.".
            Assert.All(Areas, Sub(area) Assert.Contains(area & ".", html))
        Finally
            ' Deleting recursively in Finally removes both macro files even when an assertion
            ' fails.
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownCommandsAreRefusedAndAFailureStopsTheScript()
        ' An area the processor does not know is refused before any verb is looked at.
        Assert.Equal(PerformResult.ResultEnum.UnknownCommand, Run("Frob.Nicate(1)").Result)
        ' A "(" before the first dot makes a legacy one-liner, not an area's verb.
        Assert.Equal(PerformResult.ResultEnum.UnknownCommand, Run("Frob(1.5)").Result)
        ' A known area with an unknown verb gets its own result, not UnknownCommand.
        Assert.Equal(PerformResult.ResultEnum.invalid_verb_string_for_command_area_1, Run("Number.Frobnicate(1,2)").Result)
        ' The Commands area answers an unknown verb differently from the Number area: it gives
        ' ReturnedVerbFail.
        Assert.Equal(PerformResult.ResultEnum.ReturnedVerbFail, Run("Commands.Frobnicate(1)").Result)
        ' The second line fails and stops the script, so the third is never reached.
        Dim r = Run("Number.Add(1,2)" & vbCr & "Number.Add(1)" & vbCr & "Commands.Return(reached)")
        ' The script's result comes from the failing line, which has one parameter where more are
        ' needed. It is not Exit, because Commands.Return never runs.
        Assert.Equal(PerformResult.ResultEnum.Command_must_have_parameters, r.Result)
        Assert.Equal(PerformResult.ResultEnum.EngineError, Run("Players.Play(-1,1)").Result)
        Assert.Equal(PerformResult.ResultEnum.EngineError, Run("Hardware.WriteLine(-1,1,SET)").Result)
        ' With no station open, the areas that work on one refuse.
        For Each line In {"Log.Go(-1)", "Splits.Select(-1,1)", "OnAir.RequestControl(-1)", "Qae.Go(0)"}
            ' Each refusal's message names the stationId parameter.
            Assert.Contains("stationId", Run(line).Message)
        Next
    End Sub

    <Fact>
    Public Sub ACommandThatFailsInsideEndsWithAFailedResult()
        ' A handler that throws (a port beyond the Integer range), and a script with no line left to run.
        Dim throwing = "Remote.SendTCPMessage(127.0.0.1,99999999999,x)"
        ' Each tuple pairs a script with the result the executioner must end with.
        For Each c In {(throwing, PerformResult.ResultEnum.Failed), ("REM nothing but a remark", PerformResult.ResultEnum.CommandEmpty)}
            ' As the processor runs a command: PerformCommandAsync waits for Completed.
            Dim executioner As New Executioner(New Processor())
            executioner.DoCommand(False, c.Item1, ProcessorBase.CommandSourceEnum.TCPPort, 0)
            ' DoCommand has already finished here, so Status and Result can be read straight after
            ' it returns.
            Assert.Equal(ExecutionerBase.StatusEnum.Completed, executioner.Status)
            Assert.Equal(c.Item2, executioner.Result.Result)
        Next
        ' IgnoreFails passes a line that throws as it passes one that fails.
        Assert.Equal("reached", Run("Commands.IgnoreFails" & vbCr & throwing & vbCr & "Commands.Return(reached)").ReturnValue)
    End Sub

    <Fact>
    Public Sub ExternalStartsTheProgramItIsGiven()
        ' This is a unique path in the temp folder; the file does not exist until the started
        ' program makes it.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' Success is returned once the program is started, not when it has finished.
        Assert.Equal(PerformResult.ResultEnum.Success, Run($"External.Open(/bin/touch,{file})").Result)
        Try
            ' SpinUntil polls for up to 30 seconds, because the started program creates the file
            ' on its own time.
            Assert.True(Threading.SpinWait.SpinUntil(Function() IO.File.Exists(file), 30000))
        Finally
            IO.File.Delete(file)
        End Try
        ' OpenWithStyle given only a program, with no style, counts as missing parameters.
        Assert.Equal(PerformResult.ResultEnum.FailedMissingParameters, Run("External.OpenWithStyle(/bin/touch)").Result)
        ' "Sideways" is not an accepted style, so the parameters are refused as invalid.
        Assert.Equal(PerformResult.ResultEnum.FailedInvalidParameters, Run($"External.OpenWithStyle(/bin/touch,Sideways,{file})").Result)
    End Sub

    <Fact>
    Public Sub CommandsNumbersAndSystemWorkOutAndHandOnTheirValues()
        ' The bracketed command is worked out first, 10-1-2=7, and its value is handed to Return.
        Assert.Equal("7", Run("Commands.Return([Number.Subtract(10,1,2)])").ReturnValue)
        Assert.Equal(Environment.MachineName, Run("Commands.Return([System.GetComputerName()])").ReturnValue)
        Dim waited = Run("Commands.Wait(0.2)")
        Assert.Equal(PerformResult.ResultEnum.Ok, waited.Result)
        ' A wait time that is not a number fails with UnknownFail, not with a parameter result.
        Assert.Equal(PerformResult.ResultEnum.UnknownFail, Run("Commands.Wait(abc)").Result)
    End Sub

    <Fact>
    Public Sub RemoteSendsItsMessageToTheGivenPeer()
        ' Port 0 lets the system choose a free loopback port, which is read back at 119.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Try
                ' The accept is started before the message is sent, so the command's connection is
                ' taken.
                Dim accepted = listener.AcceptTcpClientAsync()
                Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
                ' The message is percent-encoded: %28 and %29 are the brackets and %0D is a
                ' carriage return. The peer therefore reads one line, "Qae.Go(0)".
                Assert.Equal(PerformResult.ResultEnum.Ok, Run($"Remote.SendTCPMessage(127.0.0.1,{port},Qae.Go%280%29%0D)").Result)
                Assert.True(accepted.Wait(30000))
                Using client = accepted.Result, reader As New IO.StreamReader(client.GetStream())
                    Assert.Equal("Qae.Go(0)", reader.ReadLine())
                End Using
                Dim received = udp.ReceiveAsync()
                ' The "+" in the message arrives as a space, as 128 checks against the datagram's
                ' ASCII bytes.
                Assert.Equal(PerformResult.ResultEnum.Ok, Run($"Remote.SendUDPMessage(127.0.0.1,{DirectCast(udp.Client.LocalEndPoint, IPEndPoint).Port},Hello+there)").Result)
                Assert.True(received.Wait(30000))
                Assert.Equal("Hello there", Text.Encoding.ASCII.GetString(received.Result.Buffer))
                ' Port 0 as the destination gives SubsystemNotSpecified.
                Assert.Equal(PerformResult.ResultEnum.SubsystemNotSpecified, Run("Remote.SendTCPMessage(127.0.0.1,0,x)").Result)
            Finally
                listener.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheTcpPortAnswersHelp()
        Dim processor As New Processor()
        Dim port = FreePort()
        ' The listener must start on the chosen port before a client can connect.
        Assert.True(processor.StartTcpListener(port, TimeSpan.FromMinutes(1)))
        Try
            Using client As New TcpClient("127.0.0.1", port),
                  reader As New IO.StreamReader(client.GetStream()),
                  writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True}
                ' The first line the client receives is the greeting.
                Assert.StartsWith("+Connected to ", reader.ReadLine())
                ' The command ends with a carriage return, which marks the end of a command line
                ' on this port.
                writer.Write("help" & vbCr)
                ' The help answer starts with the heading of the area whose name sorts first.
                Assert.Equal($"'{Areas.OrderBy(Function(a) a).First()}' Commands:", reader.ReadLine())
            End Using
        Finally
            processor.StopTcpListener()
        End Try
    End Sub

End Class

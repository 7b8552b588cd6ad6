Imports System.Threading

''' <summary>
''' The host of the Hardware Service: runs it for a profile until Ctrl+C (SIGINT).
''' Usage: GaldeLioHardwareService5.exe [profileName] [/debug[=Maximum]]
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        ' The first argument not starting with "/" is the profile name, and options such as /debug
        ' are skipped; with no such argument the profile is "Default". For example, args
        ' {"/debug", "Studio"} give "Studio".
        Dim profileName As String = If(args.FirstOrDefault(Function(a) Not a.StartsWith("/")), "Default")
        Dim stopped As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling keeps the process alive on Ctrl+C, so
                                               ' Main, released by the event, can stop the server
                                               ' itself before exiting.
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub

        Using server As New HardwareServer
            If Not server.StartServer(profileName, New RemoteEndpointBehavior) Then
                Console.Error.WriteLine($"{Hardware.HardwareServiceName} could not start for profile {profileName}.")
                Return 1
            End If
            Console.WriteLine($"{Hardware.HardwareServiceName} started for profile {profileName}. Ctrl+C stops it.")
            stopped.WaitOne()
            ' The exit code is 0 only when StopServer returns True; a failed start or a failed
            ' stop both give 1.
            Dim stoppedCleanly As Boolean = server.StopServer()
            Console.WriteLine($"{Hardware.HardwareServiceName} stopped.")
            Return If(stoppedCleanly, 0, 1)
        End Using
    End Function

End Module

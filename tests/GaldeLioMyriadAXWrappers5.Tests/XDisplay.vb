Imports System.Runtime.InteropServices

''' <summary>
''' Mono's Windows Forms needs an X display to create any control. Without one (no DISPLAY), this
''' starts a virtual one (Xvfb, Debian's xvfb package) for the tests' controls, waits until it takes
''' clients, and ends it after them (by SIGTERM, so that it removes its lock file).
''' </summary>
Public NotInheritable Class XDisplay
    Implements IDisposable

    Private ReadOnly _Server As Process

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(name As String) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(display As IntPtr) As Integer
    End Function

    Public Sub New()
        If Environment.OSVersion.Platform <> PlatformID.Unix OrElse Environment.GetEnvironmentVariable("DISPLAY") > "" Then Return
        Dim number As Integer = 90
        Do While File.Exists($"/tmp/.X{number}-lock")
            number += 1
        Loop
        _Server = Process.Start(New ProcessStartInfo("Xvfb", $":{number} -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardError = True})
        _Server.BeginErrorReadLine()
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        Do
            Threading.Thread.Sleep(50)
            Dim client As IntPtr = XOpenDisplay($":{number}")
            If client <> IntPtr.Zero Then
                XCloseDisplay(client)
                Exit Do
            End If
        Loop Until Date.UtcNow > deadline
        Environment.SetEnvironmentVariable("DISPLAY", $":{number}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Server Is Nothing Then Return
        Process.Start("kill", _Server.Id.ToString()).WaitForExit()
        _Server.WaitForExit()
        _Server.Dispose()
    End Sub

End Class

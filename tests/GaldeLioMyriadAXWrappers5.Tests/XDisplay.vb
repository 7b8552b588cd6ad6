''' <summary>
''' Mono's Windows Forms needs an X display to create any control. Without one (no DISPLAY), this
''' starts a virtual one (Xvfb, Debian's xvfb package) for the tests' controls and ends it after them
''' (by SIGTERM, so that it removes its lock file).
''' </summary>
Public NotInheritable Class XDisplay
    Implements IDisposable

    Private ReadOnly _Server As Process

    Public Sub New()
        If Environment.OSVersion.Platform <> PlatformID.Unix OrElse Environment.GetEnvironmentVariable("DISPLAY") > "" Then Return
        ' -displayfd: Xvfb takes a free display number and writes it once it takes clients;
        ' -noreset: it doesn't reset when its last client leaves (a connection made then is refused).
        _Server = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp -noreset") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _Server.BeginErrorReadLine()
        Environment.SetEnvironmentVariable("DISPLAY", ":" & _Server.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Server Is Nothing Then Return
        Process.Start("kill", _Server.Id.ToString()).WaitForExit()
        _Server.WaitForExit()
        _Server.Dispose()
    End Sub

End Class

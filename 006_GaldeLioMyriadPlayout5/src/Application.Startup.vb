Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5
Imports SplashScreen = GaldeLio.Common5.SplashScreen

Partial Public Class Application

    ''' <summary>
    ''' The program's start. /Profile=name (Profile1 when absent) picks the profile and /silent
    ''' turns off message boxes. The licence is checked first; StartApplicationAsync then loads the
    ''' settings, engine and database, and the program shuts down with its exit code when it fails.
    ''' Then the main window is shown, a user logs in and a station opens; when the QAE was running
    ''' as the program last stopped, the station carries on after a countdown.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ___BRDebug.InitDebug("", Environment.GetCommandLineArgs.ToList)
        EnterMethod()

        CmdLineSilent = Environment.CommandLine.IndexOf("/silent", StringComparison.InvariantCultureIgnoreCase) >= 0
        If CmdLineSilent Then SuppressApplicationMessageBoxes = True
        ' Errors not reported silently are shown, above the splash too, while message boxes aren't
        ' suppressed; they may come from any thread.
        ___BRDebug.ShowError = Sub(text) If Not SuppressApplicationMessageBoxes Then MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile")
        DesktopAppShared.ProfileName = If(profileName > "", profileName, "Profile1")
        DesktopAppShared.ProfileDescription = New ProfileDescription With {.ProfileName = DesktopAppShared.ProfileName}

        MainSplash = New Common5.SplashScreen(Common5.SplashScreen.SplashInfoClass.GetFromVbAssembly(My.Application.Info))
        MainSplash.ShowMyriadSplash()
        MainSplash.TopMost = SplashIsTopMost

        MainSplash.SetCurrentAction("Checking the licence...")
        _LicenseManager = New Licensing5.LicenseManager(LICENSE_PARAMETERS, "MyriadPlayout5", True)
        _LicenseManager.RequestFeaturesDelegate = AddressOf RequestFeaturesCodeFeaturesHandler
        If Not Await _LicenseManager.GetValidLicenseAsync(LICENSE_PRODUCTID, My.Application.Info.AssemblyName, False, CmdLineSilent) Then
            MainSplash.Close()
            ExitMethod("no valid licence")
            Shutdown(ExitCodesEnum.UserCancelled)
            Return
        End If
        _LicenseManager.StartBackgroundAuthentication()

        Dim result As ExitCodesEnum = Await StartApplicationAsync()
        If result <> ExitCodesEnum.OK Then
            MainSplash.Close()
            ExitMethod(result.ToString)
            Shutdown(result)
            Return
        End If

        _AppTimer = New Timers.Timer(1000) With {.AutoReset = False}
        _AppTimer.Start()

        LayoutManager = New Layouts.LayoutManager(Dispatcher, IO.Path.Combine(SharedSettings.FileLocations.Data, "Layouts"), 1, 1, MyriadDatabase, DesktopAppShared.ProfileName)
        Dim window As New MainWindow
        MainPlayoutWindow = window
        MainWindow = window
        AllMainWindows.Add(window)
        window.Show()
        DirectCast(window, IMainWindowBasic).SetupWindow()
        DesktopAppShared.InitialiseApplicationWideKeyHandler()
        MainSplash.LoadComplete()

        ' Read before a station opens: its QAE writes it again as its mode changes.
        Dim qaeWasRunning As Boolean = PlayoutSettingsCore.LastQaeWasRunning
        If Await PromptForLoginAsync(LoginReasonEnum.Startup, "", CmdLineSilent) Then
            If Await PromptOpenStationAsync(LoginReasonEnum.Startup, CmdLineSilent) AndAlso qaeWasRunning Then
                ' The QAE was running when the program stopped: unless the countdown is cancelled,
                ' the stations opened carry on in auto (DoAutoRestartAsync).
                Dim countdown As New AutoRestartWindow(TimeSpan.FromSeconds(10)) With {.Owner = window}
                If countdown.ShowDialog() Then
                    For Each station As ActiveStationInfo In ActiveStations.Values.ToList()
                        Await DoAutoRestartAsync(station)
                    Next
                End If
            End If
        End If
        IsStarting = False
        ExitMethod()
    End Sub

End Class

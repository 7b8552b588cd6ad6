' Runs the WPF host's startup and exit sequence. Startup sets up debug tracing and stops early
' when required runtimes are missing or another instance is running. It then reads the /silent and
' /minimised switches, shows a splash, and creates the MediaEngineServerHost. Only if
' StartEngineHostApplication succeeds does it open the main window bound to that server. Log items
' raised by the server reach the shared application log through the WithEvents field. On exit the
' server's listeners are shut down before the engine is terminated, and the settings profile is
' saved.
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports SplashScreen = GaldeLio.Common5.SplashScreen

Partial Public Class Application
    Inherits System.Windows.Application

    Public CmdLineSilent As Boolean = False
    Public SuppressApplicationMessageBoxes As Boolean = False
    Public AppMetrics As New Metrics(Me, False)
    Public Splash As SplashScreen
    Public SplashIsTopMost As Boolean = True

    Private _EngineHostSettings As EngineHostSettings
    ''' <summary>
    ''' The setter skips the assignment when the new value equals the current one; while the current
    ''' value is Nothing, any value is stored.
    ''' </summary>
    Public Property EngineHostSettings() As EngineHostSettings
        Get
            Return _EngineHostSettings
        End Get
        Private Set(value As EngineHostSettings)
            If (_EngineHostSettings Is Nothing) OrElse (Not _EngineHostSettings.Equals(value)) Then
                _EngineHostSettings = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because the field is WithEvents, each assignment moves the Handles subscription below to the
    ''' new object, and assigning Nothing detaches it.
    ''' </summary>
    Private WithEvents _MediaEngineServer As MediaEngineServerHost
    Public Property MediaEngineServer() As MediaEngineServerHost
        Get
            Return _MediaEngineServer
        End Get
        Set(value As MediaEngineServerHost)
            If (_MediaEngineServer Is Nothing) OrElse (Not _MediaEngineServer.Equals(value)) Then
                _MediaEngineServer = value
            End If
        End Set
    End Property


    Private Sub _MediaEngineServer_LogHistoryItemEvent(ByVal Item As AppLogItemStruct) Handles _MediaEngineServer.LogHistoryItemEvent
        ' Items whose timestamp is the default value are dropped instead of logged.
        If Item.ItemDateTime <> Nothing Then
            MediaEngCoreShared.AppLog.Add(Item)
        End If
    End Sub


    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' Set license key for Xceed.toolkit library
        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "XCEED_LICENSE_KEY"

        Dim SplashInfo As SplashScreen.SplashInfoClass
        Dim DialogueName As String = ""
        ' DialogueName is reused below as the step label passed to each trace call.
        ___BRDebug.InitDebug(DialogueName, Environment.GetCommandLineArgs.ToList)

        ___BRDebug.EnterMethod()

        If ___BRGeneral.CheckAndPromptForVS2015Runtimes("PSSStream4WAS") = False Then
            DialogueName = "VS2015 Runtimes not found"
            ___BRDebug.ExitMethod(DialogueName)
            ' Shutdown raises Exit, so Application_Exit also runs on these early paths, where its
            ' null checks find no server yet.
            Shutdown()
            Exit Sub
        End If

        DialogueName = "Setting library debug modes"
        ___BRDebug.Append(DialogueName, DebugMode.Normal)
        CommonShared.SetDebugMode("", ___BRDebug.DebugMode)
        MediaEngCoreShared.SetDebugMode("", ___BRDebug.DebugMode)

        ' This is a case-insensitive substring search over the whole command line, so "/SILENT" or
        ' even "/silentx" also sets the flag.
        CmdLineSilent = (Environment.CommandLine.IndexOf("/silent", System.StringComparison.InvariantCultureIgnoreCase) >= 0)
        If CmdLineSilent = True Then
            SuppressApplicationMessageBoxes = True
        End If
        ' Errors not reported silently are shown while message boxes aren't suppressed; they may
        ' come from any thread.
        ___BRDebug.ShowError = Sub(text) If Not SuppressApplicationMessageBoxes Then MessageBox.Show(text, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)

        If ___BRGeneral.IsApplicationAlreadyRunning(CmdLineSilent) = True Then
            Shutdown()
            Exit Sub
        End If

        AppMetrics.InitialiseApplicationAsync("HOCKEYAPP_APP_ID", "HOCKEYAPP_APP_GUID", "MediaEngineHost", False)

        SplashInfo = SplashScreen.SplashInfoClass.GetFromVbAssembly(My.Application.Info)
        SplashInfo.ProductName = "Media Engine Host"
        ' In WPF Visual Basic projects My.Application is this application object, so this fills
        ' the Splash field used in the lines below.
        My.Application.Splash = New SplashScreen(SplashInfo)

        SplashIsTopMost = False
        Splash.ShowMyriadSplash()
        Splash.TopMost = SplashIsTopMost
        ' Startup waits here until the splash has finished fading in.
        Splash.Dialog.WaitForFadeInToComplete()

        ' Settings are carried over from a previous install once, then the flag is cleared and
        ' saved; any failure is swallowed so startup goes on with current settings.
        Try
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            End If
        Catch Ex As Exception
            ' Do nothing
        End Try

        DialogueName = "Created engine object"
        ___BRDebug.Append(DialogueName, DebugMode.Normal)

        ' Creating the host through the property wires LogHistoryItemEvent before the "Starting"
        ' entry is logged.
        MediaEngineServer = New MediaEngineServerHost()

        DialogueName = "Engine object created"
        ___BRDebug.Append(DialogueName, DebugMode.Normal)

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationAction, "", "Starting")

        ' On failure no window is created; the splash is closed and the application shuts down.
        If StartEngineHostApplication() = False Then
            Splash.Close()
            Current.Shutdown()
            Return
        End If

        Dim tmpMainWindow As New MainWindow(_MediaEngineServer)
        ' Either spelling of the switch starts the window minimised, matched the same loose way as
        ' /silent.
        If ((Environment.CommandLine.IndexOf("/minimised", System.StringComparison.InvariantCultureIgnoreCase) >= 0) Or (Environment.CommandLine.IndexOf("/minimized", System.StringComparison.InvariantCultureIgnoreCase) >= 0)) Then
            tmpMainWindow.WindowState = WindowState.Minimized
        End If

        MainWindow = tmpMainWindow
        tmpMainWindow.Show()

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationAction, "", "Ready")
        ' "Ready" is logged before the window attaches to the engine.
        tmpMainWindow.AttachToEngine()

        With Splash
            .SetCurrentAction("Ready.")
            .LoadComplete()
        End With

        AppMetrics.SendCrashReportsToHockeyAppAsync()
        AppMetrics.ApplicationStartupFinished()
        ' The splash reference is dropped only after LoadComplete.
        Splash = Nothing

        DialogueName = "Success"
        ___BRDebug.ExitMethod(DialogueName)
    End Sub

    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.Exit
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationAction, "", "Closing")

        If _MediaEngineServer IsNot Nothing Then
            With _MediaEngineServer
                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationAction, "", "Shutting down MediaEngineServer")
                ' Listeners are shut down before the engine is terminated; clearing the property
                ' afterwards also detaches the log event handler.
                .ShutdownListeners()
                .TerminateMediaEngine()
            End With
            MediaEngineServer = Nothing
        End If

        If _EngineHostSettings IsNot Nothing Then
            _EngineHostSettings.SaveProfile()
        End If

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationAction, "", "Closed - Final tidyup complete.")
    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo for the executing assembly.
    ''' </summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

Imports GaldeLio.MyriadMediaEngineCore5

Partial Public Class Application

    ''' <summary>
    ''' Loads the host settings and the media engine of the profile (/Profile=name on the command
    ''' line, else Profile1) with its players, and starts the engine and player services on
    ''' My.Settings.EnginePort. False when the engine or its services could not be started.
    ''' </summary>
    Private Function StartEngineHostApplication() As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim profileName = ModGeneral.GetStringSection2(Environment.CommandLine, "/Profile")
        If profileName = "" Then profileName = "Profile1"

        Splash.SetCurrentAction($"Loading profile {profileName}")
        EngineHostSettings = New EngineHostSettings()
        EngineHostSettings.LoadProfile(profileName)

        Splash.SetCurrentAction("Loading the media engine")
        If Not MediaEngineServer.LoadMediaEngine(profileName, CmdLineSilent) Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationError, "", $"The media engine of profile {profileName} could not be loaded")
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to load the media engine")
            Return False
        End If

        Splash.SetCurrentAction("Starting the listeners")
        If Not MediaEngineServer.StartupListeners(My.Settings.EnginePort, CmdLineSilent) Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.ApplicationError, "", $"Could not listen on port {My.Settings.EnginePort.ToInvariantString()}")
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed to start the listeners")
            Return False
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function

End Class

Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Xceed
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayout5.DRAirLite
Imports GaldeLio.Smx5
Imports Microsoft.VisualBasic.FileIO
Imports FileSystem = Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements ComponentModel.INotifyPropertyChanged

#Region "startup"

    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)

#Region "get SharedSettings"

        ' LastQaeWasRunning is read before any settings step because those steps may reset it to
        ' False. The captured value later decides both the restart event and whether the last
        ' database is reopened.
        MainSplash.SetCurrentAction("Loading shared settings...")

        'get any settings from playoutsettings that existed prior to the addition of sharedsettings
        Dim isQaeRunning As Boolean = PlayoutSettingsCore.LastQaeWasRunning

        'always use the MainProfile for any instance
        Dim s As New SharedSettings
        Dim r As SharedSettings.LoadSettingsResultEnum = s.LoadProfile(DesktopAppShared.ProfileName, False, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
        ' The setup wizard runs when no profile exists, or when "/setupwizard" appears anywhere on
        ' the command line, in any case. A fresh SharedSettings is then loaded so nothing from the
        ' failed load carries over.
        If r = SharedSettings.LoadSettingsResultEnum.NotFound Or Environment.CommandLine.IndexOf("/setupwizard", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            'first time this app has been executed (no settingsfile) or checking the connection
            IsFirstRun = True
            'run setup wizard
            If Not DoSetupWizard() Then Return ExitCodesEnum.UserCancelled
            s = New SharedSettings
            r = s.LoadProfile(DesktopAppShared.ProfileName, False, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
        End If
        ' Only Loaded passes straight through. Any other first result, Upgraded included, sends
        ' the user through the settings window. After that edit, both Loaded and Upgraded are
        ' accepted.
        Select Case r
            Case SharedSettings.LoadSettingsResultEnum.Loaded
            Case Else
                'reset the LastQaeWasRunning flag because the user may have pressed CANCEL during a previous startup after the failing to connect to a playout engine,
                'but better to pre-empt this before user can bugger things up
                PlayoutSettingsCore.LastQaeWasRunning = False
                'let user review / edit sharedsettings for this profile
                Dim shredSettings As New PlayoutSettingsWindow(DesktopAppShared.ProfileName, PlayoutSettingsWindow.DisplaySettingsFlags.Normal) : Dim ok As Boolean? = shredSettings.ShowDialog
                If Not ok Then
                    ExitMethod("failed to get new sharedsettings from user")
                    Return ExitCodesEnum.InitialSettingsError
                End If
                'reload to pick up for latest admin / user settings
                r = s.LoadProfile(DesktopAppShared.ProfileName, True, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
                If r <> SharedSettings.LoadSettingsResultEnum.Loaded And r <> SharedSettings.LoadSettingsResultEnum.Upgraded Then
                    ExitMethod("failed to SharedSettings.LoadProfile after user edit")
                    Return ExitCodesEnum.InitialSettingsError
                End If
        End Select

        ' SharedSettings is published only after a successful load, so later steps never see a
        ' partly loaded profile.
        SharedSettings = s

#End Region

#Region "get PlayoutSettings"

        MainSplash.SetCurrentAction("Loading playout settings...")

        'use the MainProfile for any instance
        Dim pSettings As New PlayoutSettings()
        ' On failure the flag is cleared for the same reason as above, so a cancelled start
        ' doesn't leave the next start reopening the last database.
        If Not pSettings.LoadProfile(DesktopAppShared.ProfileName, False) Then
            'reset the LastQaeWasRunning flag because the user may have pressed CANCEL during a previous startup after the failing to connect to a playout engine,
            'but better to pre-empt this before user can bugger things up
            PlayoutSettingsCore.LastQaeWasRunning = False
            ExitMethod("couldn't load Playout Settings")
            Return ExitCodesEnum.PlayoutSettingsError
        End If
        'keep track of the (possibly updated) playout settings
        PlayoutSettings = pSettings
        'keep track of latest profile name (only gets saved during shutdown, Side1 will normally find this in its MainProfile)
        PlayoutSettingsCore.LastProfile = DesktopAppShared.ProfileName

#End Region

#Region "check sql server connection"

        If AllowedFeatures.Database Then

            Dim sql As SqlConnectionSettings = SharedSettings.FileLocations.SqlConnectionSettings
            MainSplash.SetCurrentAction("Testing connection to the Database Server...")

            ' For LocalDB connection strings, a shorter test runs first and its result is ignored.
            ' Only the 10 test below decides whether startup continues.
            If sql.ConnectionString.IndexOf("localdb", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Await sql.TestServerConnectionAsync(5, True)
            End If

            If Not Await sql.TestServerConnectionAsync(10, CmdLineSilent) Then
                ExitMethod("failed to Test connection to the database server")
                Return ExitCodesEnum.InitialSettingsError
            End If

        End If

#End Region

#Region "create Media Engine (QAE)"

        MainSplash.SetCurrentAction("Loading Media Engine...")

        Dim plyrType As MediaEngine.PlayerTypeEnum = PlayoutSettings.MediaEngineConnection.MediaEngineType
        Dim qaeAddress As String = PlayoutSettings.MediaEngineConnection.RemoteEngineAddress

        'allow command line to override remote for diagnostic purposes
        If Environment.CommandLine.IndexOf("/remoteengine", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim addr As String = ModGeneral.GetStringSection2(Environment.CommandLine, "/RemoteEngine", "=", False, " ", True)
            If addr > "" Then
                ' An address without a port gets 9191 appended, e.g. "host" becomes "host:9191".
                ' An empty "/RemoteEngine=" still forces Remote, but keeps the address from the
                ' settings.
                If addr.IndexOf(":", StringComparison.InvariantCultureIgnoreCase) < 0 Then addr &= ":" & ModGeneral.ToInvariantString(9191)
                qaeAddress = addr
            End If
            'force remote
            plyrType = MediaEngine.PlayerTypeEnum.Remote
        End If


        'allow command line to force "local" engine
        If Environment.CommandLine.IndexOf("/localengine", StringComparison.InvariantCultureIgnoreCase) >= 0 Then plyrType = MediaEngine.PlayerTypeEnum.Local

        MainSplash.SetCurrentAction($"Loading Media Engine ({EnumDescription(plyrType)})...")

        ' The database created later is built from MediaEngine.Settings, so the engine must exist
        ' before the database step.
        If Not CreateSharedMediaEngine(DesktopAppShared.ProfileName, plyrType, qaeAddress) Then
            ExitMethod("failed to load media engine")
            Return ExitCodesEnum.MediaEngineError
        End If

#End Region

#Region "load or open Directory Database"

        If AllowedFeatures.Security Then

            'load Directory Database - does not connect to database

            Dim pi As ProductInfo

            'construct information for application and component registration
            If LicenseManager.IsEvaluationLicense Then
                ' Evaluation licences register under fixed placeholder name and id values instead
                ' of licence details.
                pi = New ProductInfo("Evaluation", "EVAL", MYRIADPLAYOUT_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
            Else
                pi = New ProductInfo(LicenseManager.LicenseName, LicenseManager.PSQUID, MYRIADPLAYOUT_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
            End If

            Dim d As New DirectoryDatabase(pi)

            With d

                'make forced profile
                Const USE_FORCED_DIRECTORY_SETTINGS = True
                If USE_FORCED_DIRECTORY_SETTINGS Then
                    .LoadProfile(SharedSettings.ProfileName, True)
                    ' The directory always uses the same SQL connection string as the shared
                    ' settings.
                    .SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
                Else

                    'check Directory Database settings file exists - user may need to verify location if not !!
                    Try
                        Dim ldr As DirectoryDatabase.LoadSettingsResultEnum = .LoadProfile(SharedSettings.ProfileName, CmdLineSilent)
                        Select Case ldr
                            Case DirectoryDatabase.LoadSettingsResultEnum.NotFound

                                'create default settingsfile and database
                                .SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
                                .SaveProfile(CmdLineSilent)

                                'now try reading agian (just in case it failed to save - fake it till you make it ?? :-)
                                'need to do this to initialise the settingsfilepath internally
                                If .LoadProfile(SharedSettings.ProfileName, CmdLineSilent) = DirectoryDatabase.LoadSettingsResultEnum.NotFound Then
                                    'failed to load/save DirectoryDatabase settingsfiel profile
                                    ExitMethod("failed to load Directory Database Profile")
                                    Return ExitCodesEnum.DirectoryAccessError
                                End If

                            Case DirectoryDatabase.LoadSettingsResultEnum.SelectionCancelled

                                'show load/save location ?
                                If Not .ShowLocation(Nothing) Then
                                    ExitMethod("user cancelled showing directory database location")
                                    Return ExitCodesEnum.DirectoryAccessError
                                End If

                                'try saving again
                                .SaveProfile(CmdLineSilent)
                                'try loading again (just in case ?)
                                If .LoadProfile(SharedSettings.ProfileName, CmdLineSilent) = DirectoryDatabase.LoadSettingsResultEnum.NotFound Then
                                    'failed to load/save DirectoryDatabase settingsfiel profile
                                    ExitMethod("failed to load Directory Database Profile post user location selection")
                                    Return ExitCodesEnum.DirectoryAccessError
                                End If

                        End Select

                    Catch ex As Exception
                        ReportError("loading the Directory Database Profile settings", ex, CmdLineSilent)
                        ExitMethod("failed to load the Directory Database Profile settings")
                        Return ExitCodesEnum.DirectoryAccessError
                    End Try

                End If

                'open connection to Directory Database
                Try
                    ' A False result and an exception are handled the same way: both end startup
                    ' with DirectoryAccessError.
                    If Not Await .OpenDefaultDatabaseAsync(CmdLineSilent) Then
                        ExitMethod("failed to open Directory Database")
                        Return ExitCodesEnum.DirectoryAccessError
                    End If
                Catch ex As Exception
                    ReportError("Opening the Directory Database", ex, CmdLineSilent)
                    ExitMethod("failed to open Directory Database")
                    Return ExitCodesEnum.DirectoryAccessError
                End Try

                'make sure we have any registerd Application Area info correct in the database
                'check each Application Area in turn - this could possibly be done in parallel on separate threads and then waited on for the final results ?
                Dim appAreas As List(Of SecurityLogging.ApplicationAreaInfo) = SecurityLogging.GetAllApplicationAreas()
                Dim justAddedNewAppArea As Boolean = False
                For Each app In appAreas
                    Dim ver As Single
                    ver = Await .QueryRegisteredApplicationAreaVersionAsync(app.AppAreaId, CmdLineSilent)
                    ' A version of 0 means the area is not registered yet. A failure here aborts
                    ' startup, unlike the event and version updates below, which are only logged
                    ' or reported.
                    If ver = 0 Then
                        justAddedNewAppArea = True
                        Try
                            Await .RegisterApplicationAreaAsync(app.AppAreaId, EnumDescription(app.AppAreaId), 5.00081F, CmdLineSilent)
                        Catch ex As Exception
                            ReportError($"registering the Application Area '{EnumDescription(app.AppAreaId)}' with the Directory", ex, False)
                            ExitMethod("failed to open Directory Database")
                            Return ExitCodesEnum.DirectoryAccessError
                        End Try
                    End If
                    ' An area is treated as needing its event types registered while its stored
                    ' version is below 5.0007, and this includes a brand-new area whose version
                    ' read as 0. For example, a stored 5.0005 gets its events registered here and
                    ' its version raised below; a stored 5.00075 skips this and only gets the
                    ' version update; 5.00081 or higher changes nothing.
                    If ver < 5.0007F And app.EventsEnum IsNot Nothing Then
                        justAddedNewAppArea = True
                        'check if any new EventTypes
                        Try
                            Await .RegisterApplicationEventInfosAsync(app.AppAreaId, app.EventsEnum, CmdLineSilent)
                        Catch ex As Exception
                            Dim msg As String
                            msg = $"Failed to register application events for '{EnumDescription(app.AppAreaId)}' in the Directory Database"
                            Append(msg, DebugMode.Normal, DebugIndent.None)
                        End Try
                    End If
                    ' Checking ver > 0 keeps an area that was just registered above from being
                    ' registered twice. Single-precision values are compared, so the stored
                    ' version must round-trip as the same Single.
                    If ver > 0 And ver < 5.00081F Then
                        'need to update version info
                        Try
                            Await .RegisterApplicationAreaAsync(app.AppAreaId, EnumDescription(app.AppAreaId), 5.00081F, CmdLineSilent)
                            justAddedNewAppArea = True
                        Catch ex As Exception
                            ReportError($"updating the registration for the Application Area '{EnumDescription(app.AppAreaId)}' with the Directory", ex, False)
                        End Try
                    End If
                Next

                'make sure we have the latest Application Permission info in the database
                If justAddedNewAppArea Then
                    ' Permissions are re-registered only when at least one area was added or
                    ' updated in the loop above, so an unchanged directory costs no extra writes.
                    Try
                        Dim appPerms As List(Of ApplicationPermissionInfo) = MyriadPermissions.GetAllPermissionIDs()
                        Await .RegisterApplicationPermissionInfosAsync(appPerms, CmdLineSilent)
                    Catch ex As Exception
                        ReportError("updating the registration for the Application Permissions with the Directory", ex, False)
                    End Try
                End If

            End With

            ' DirectoryDatabase is assigned only after opening and registration get past every
            ' abort point, so an early return leaves it unset.
            DirectoryDatabase = d

            'log this startup if the QAE was running (to try and indicate we may have been restarted after an exception or FAIL)
            If isQaeRunning Then
                ' This is logged only when the previous session ended with the engine running.
                Await d.AddEventAsync(New EventItem(2004, 1, "", EventItem.DirectoryEventStatusEnum.None))
            End If

        End If

#End Region

        '### From here, it's possible to have an app without a database


#Region "get opening Myriad database"

        Dim fls As SharedSettings.FileLocationsClass = SharedSettings.FileLocations

        ' With the Database feature off, MyriadDatabase stays Nothing. The template, favourites
        ' and smart-info steps below check for that.
        If AllowedFeatures.Database Then

            'get default database name to open by checking (in order of preference)
            '1. last database open
            '2. database saved with current station
            '3. command line
            '4. auto open startup setting
            '5. user selection

            MainSplash.SetCurrentAction("Checking for database...")

            Dim lastDb As String = PlayoutSettings.LastDatabase
            Dim lastStn As Integer = PlayoutSettings.LastStationId

            Dim dbName As String = ""

            Dim dbx As String

            'check 1 - database
            If isQaeRunning And lastDb > "" Then
                MainSplash.SetCurrentAction($"Checking previous database '{lastDb}' exists...")
                ' In this single-line If, both statements after Else belong to the Else. A missing
                ' last database clears LastQaeWasRunning, so the next start won't try it again.
                If DatabaseFn.CheckDatabaseExists(fls.SqlConnectionSettings.ConnectionString, lastDb, CmdLineSilent) Then dbName = lastDb Else lastDb = "" : PlayoutSettingsCore.LastQaeWasRunning = False
            End If

            'check 3 - command line
            If dbName = "" Then
                ' This expects "/Database=name" on the command line. A name that doesn't exist is
                ' dropped and the next check is tried.
                dbx = ModGeneral.GetStringSection2(Environment.CommandLine, "/" & "Database", "=", False, " ", True)
                If dbx > "" Then
                    MainSplash.SetCurrentAction($"Checking command line database '{dbx}' exists...")
                    If DatabaseFn.CheckDatabaseExists(fls.SqlConnectionSettings.ConnectionString, dbx, CmdLineSilent) Then dbName = dbx Else dbx = ""
                End If
            End If

            'check 4 - auto open startup setting
            If dbName = "" Then
                With PlayoutSettings.Startup
                    If .AutoOpenDatabase And .InitialDatabase > "" Then
                        MainSplash.SetCurrentAction($"Checking startup database '{ .InitialDatabase }' exists...")
                        If DatabaseFn.CheckDatabaseExists(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, .InitialDatabase, CmdLineSilent) Then dbName = .InitialDatabase
                    End If
                End With
            End If

            'check 5 - user selects a database or creates new one
            Select Case dbName
                Case "" 'no database or offline
                    Dim sdwp As New Common5.SelectDatabaseWindow.SelectDatabaseWindowParams
                    sdwp.SelectedDatabase = PlayoutSettings.LastDatabase
                    sdwp.AllowEditing = True

                    'check users own database exists
                    Dim dbs As List(Of Common5.DatabaseDescription) = Databases.ReadAllDatabaseDescriptions(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, Common5.DatabaseDescription.DatabaseTypeEnum.Myriad, 2, CmdLineSilent)
                    ' A Nothing or empty list means no Myriad database was found, so "Myriad5" is
                    ' created and preselected. If creating it fails, the preselection stays as the
                    ' last database.
                    If dbs Is Nothing OrElse dbs.Count = 0 Then
                        'user's database doesn't exist or not found - create new myriaddatabase
                        Dim db As String = "Myriad5"
                        Dim res As Boolean = Common5.Databases.CreateDatabase(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, db, Common5.DatabaseDescription.DatabaseTypeEnum.Myriad, CmdLineSilent)
                        If res Then sdwp.SelectedDatabase = db
                    End If

                    ' The splash is taken off top-most so the selection window can appear above
                    ' it. It is restored after a database is chosen.
                    MainSplash.TopMost = False
                    MainSplash.SetCurrentAction("Asking user to select database...")
                    dbName = SelectDatabaseWindow.Show(MainSplash.Dialog, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, Common5.DatabaseDescription.DatabaseTypeEnum.Myriad, "Select database", sdwp)
                    ' An empty name means the user cancelled, and startup ends here.
                    If dbName = "" Then
                        ExitMethod("User didn't select a database")
                        Return ExitCodesEnum.NoDatabaseSelected
                    End If
                    MainSplash.TopMost = SplashIsTopMost
            End Select

            'save this as the database that was/is loaded when this user exited this station
            PlayoutSettings.LastDatabase = dbName

#Region "connect to / open a database"

            MainSplash.SetCurrentAction($"Connecting to database '{dbName}'...")

            MyriadDatabase = New MyriadDatabase(MediaEngine.Settings, SharedSettings.FileLocations)

            With MyriadDatabase

                'open the database
                MainSplash.SetCurrentAction($"Opening database '{dbName}'...")
                ' Opening happens before the location lookup, which relies on the open database.
                If Not .OpenDatabase(dbName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, True, CmdLineSilent) Then
                    ExitMethod("Failed to Open the Myriad Database")
                    Return ExitCodesEnum.DatabaseOpenError
                End If

                MainSplash.SetCurrentAction("Getting/registering Location ID...")

                'get "location" for THIS station/profile
                Dim locId As Integer = MyriadDatabase.GetLocationId(Environment.MachineName, DesktopAppShared.ProfileName, CmdLineSilent)
                ' A location id of 0 is treated as a failed lookup.
                If locId = 0 Then
                    ExitMethod("Failed to Open the Myriad Database")
                    Return ExitCodesEnum.DatabaseLocationError
                End If

                'still need to store the LocationID for this instance cos LocationId is used to view status of records locked by other, possibly current, stations
                SharedSettings.LocationId = locId
                ' The id is kept in both places because records locked by stations are shown by
                ' location, including this one.
                MyriadDatabase.LocationId = locId

            End With

#End Region

        End If

#End Region

        'check copyright report templates:
        'the app should install the Copyright Report Templates to app path in C:\Program Files (x86)\...
        'or C:\ProgramData\...

        If MyriadDatabase IsNot Nothing Then
            Dim t As String = IO.Path.Combine(MyriadDatabase.FileLocations.Reports, "Copyright", "Templates")
            Try
                If SharedMethods.CreateDirectory(t, CmdLineSilent) Then
                    ' Templates are copied only into an empty folder, so one existing file blocks
                    ' the whole copy. File.Copy doesn't overwrite. A failed file is reported and
                    ' the rest are still copied.
                    If IO.Directory.EnumerateFiles(t, "*.*").Any = False Then
                        Dim templPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "Docs", "Templates", "CopyrightReports")
                        For Each f In IO.Directory.EnumerateFiles(templPath, "*.*")
                            Try
                                IO.File.Copy(f, IO.Path.Combine(t, IO.Path.GetFileName(f)))
                            Catch ex As Exception
                                ReportError($"copying the Copyright Report Template from '{f}' to '{t}'", ex, False)
                            End Try
                        Next
                    End If
                End If
            Catch ex As Exception
                ReportError($"checking the copyright report templates in '{t}'", ex, False)
            End Try
        End If

        fls = Nothing


        'tell remote engine to check for offline playlogs
        If MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.Remote Then
            MainSplash.SetCurrentAction($"Checking for pending Playlogs on remote engine '{qaeAddress}'...")
            ' This call isn't awaited, so startup goes on while the remote engine sends its
            ' playlogs.
            MediaEngine.RemoteMediaEngineClient.RetrievePlayLogsAsync()
        End If


        Dim pcon As PlayoutSettingsCore.ConnectionSettings = PlayoutSettings.Connections

#Region "create Command Processor"

        Append("Creating command handler", DebugMode.Normal, DebugIndent.None)
        MainSplash.SetCurrentAction("Creating command handler...")
        ' The processor must exist before any listener below starts, because the listeners feed
        ' commands into it.
        CommandProcessor = New Commands.Processor

        If pcon.CmdProcessorTcpListenerEnabled Then
            ' -1 ms is the .NET convention for an infinite timeout.
            CommandProcessor.StartTcpListener(pcon.CmdProcessorTcpListenerPort, TimeSpan.FromMilliseconds(-1))
        End If

        If pcon.CmdProcessorUdpListenerEnabled Then
            My.Application.CommandProcessor.StartUdpClient(pcon.CmdProcessorUdpListenerPort)
        End If

        'check serial port
        If pcon.CmdProcessorSerialPortEnabled Then
            My.Application.CommandProcessor.StartSerialConnection(pcon.CmdProcessorSerialPort)
        End If

#End Region

        Append("Loading Hardware Manager", DebugMode.Normal, DebugIndent.None)
        MainSplash.SetCurrentAction("Loading Hardware Manager...")

        'need to temporily hide splash (always on top) because the hardwaremanager setup can't make new window modal
        MainSplash.TopMost = False
        LoadHardwareManager()
        Await LoadXKeysHandlerAsync()

        pcon = Nothing

        MainSplash.TopMost = SplashIsTopMost


#Region "create Sharable Services"

        ' Favourites stays Nothing without a database. The AEQ and DR mixers below then receive
        ' Nothing for it.
        If MyriadDatabase IsNot Nothing Then
            'favourites
            MainSplash.SetCurrentAction("Initialising Favourites...")
            Favourites = New FavouritesModel(MyriadDatabase)
            With Favourites
                .AppCallback = Me
                .SharedSettings = SharedSettings
                .MediaEngine = MediaEngine
                .HardwareManager = HardwareManager
            End With

        End If

#End Region

#Region "create Pad"

        ' pad
        MainSplash.SetCurrentAction("Initialising Pad...")
        PadMediaListPlayer = New MediaListPlayer()
        With PadMediaListPlayer
            ' Pad playback writes no play log entries. It shares the same players as the main
            ' media engine.
            .RaisePlayLogEvents = False
            .MediaList = New MediaList With {.ObserveItemChanges = True}
            .MediaPlayers = MediaEngine.MediaPlayers
        End With

#End Region

#Region "create SmartInfoEngines / ProfileservicHost"

        ' Smart info needs both features because its engines are built from the open database.
        If AllowedFeatures.SmartInfo And AllowedFeatures.Database Then
            SmartInfoEngines = New MyriadPlayoutCore5.SmartInfo.SmartInfoEngines(MyriadDatabase, MyriadDatabase.DatabaseSettings.SmartInfo, PlayoutSettings.SmartInfo.DownloadItemInformation)
        End If

        If AllowedFeatures.ServiceHost Then
            SharedPlayoutServiceHost = New PlayoutSvcHost(PlayoutSettings, MyriadDatabase, MediaEngine, SmartInfoEngines.GetEngine(0, 0, CmdLineSilent))
            SharedPlayoutServiceHost.StartupListeners(CmdLineSilent)
        End If

#End Region

#Region "create MixerInterface"

        With PlayoutSettings.Mixer
            'mixer interface
            If .MixerType <> PlayoutSettings.MixerTypeEnum.None Then
                Append("Creating mixer interface", DebugMode.Normal, DebugIndent.None)
                MainSplash.SetCurrentAction("Creating mixer interface...")

                Select Case .MixerType
                    Case PlayoutSettings.MixerTypeEnum.SRM
                        Dim j As New SRMMixer(MediaEngine, HardwareManager)
                        j.ConnectionSettings = PlayoutSettings.Mixer.Connection
                        j.Behaviour = PlayoutSettings.Mixer.Behaviour
                        ' Each mixer gets its connection and behaviour settings and is initialised
                        ' before it becomes MixerInterface. Only after that is its connection
                        ' started.
                        j.Initialise()
                        MixerInterface = j
                        MixerInterface.StartConnection()   'mixer interfaces currently use their own connection manager !!
                    Case PlayoutSettings.MixerTypeEnum.AEQ
                        Dim j As New AEQMixer(MediaEngine, HardwareManager, Favourites)
                        j.ConnectionSettings = PlayoutSettings.Mixer.Connection
                        j.Behaviour = PlayoutSettings.Mixer.Behaviour
                        j.Initialise()
                        MixerInterface = j
                        MixerInterface.StartConnection()
                    Case PlayoutSettings.MixerTypeEnum.DR
                        Dim j As New DRAirLiteMixer(MediaEngine, HardwareManager, Favourites)
                        j.ConnectionSettings = PlayoutSettings.Mixer.Connection
                        j.Behaviour = PlayoutSettings.Mixer.Behaviour
                        j.Initialise()
                        MixerInterface = j
                        MixerInterface.StartConnection()
                End Select

            End If
        End With

#End Region



        ' Every failure above returns its own exit code, so OK is reached only when all enabled
        ' steps have succeeded.
        Return ExitCodesEnum.OK

    End Function


#End Region

End Class

Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Security
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common5
Imports GaldeLio.Common5.UiInteractionController
Imports GaldeLio.Directory5
Imports GaldeLio.Licensing5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.Publishing5
Imports GaldeLio.Smx5
Imports GaldeLio.Smx5.Publishing
Imports GaldeLio.SmoothStream5
Imports GaldeLio.HardwareServiceCore5
Imports DevComponents.WpfRibbon
Imports Newtonsoft.Json
Imports Prism.Commands
Imports Prism.Mvvm
Imports Prism.Interactivity.InteractionRequest

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

#Region "Main Playout Screen"

    ''' <summary>
    ''' opens the station specified. 
    ''' Pre-reqs: The station to be opened is specified
    ''' </summary>
    Friend Function OpenStation(newStation As StationInfo, newMediaEngine As MediaEngine) As Boolean
        ' Returns True when the station is now open, including when it was already open. Returns
        ' False only when it is Nothing, not enabled, or not a Broadcast station.
        EnterMethod2(DebugMode.Normal, "")

        If newStation Is Nothing Then
            ExitMethod("no Station Info specified")
            Return False
        End If

        ' Already open counts as success. Nothing is created again, so the existing engine,
        ' connections and tiles stay as they are.
        If ActiveStations.ContainsKey(newStation.StationId) Then
            ExitMethod("Station already open")
            Return True
        End If

        If Not newStation.IsEnabled Then
            MessageBox.Show($"The Station '{newStation.StationName}' is not enabled so cannot be opened", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod("no Station Info specified")
            Return False
        End If

        If newStation.StationType <> StationInfo.StationTypeEnum.Broadcast Then
            MessageBox.Show($"The Station '{newStation.StationName}' is not enabled so cannot be opened", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod("no Station Info specified")
            Return False
        End If

        Dim app = My.Application
        Dim new_aec As ActiveStationInfo
        With app
            Append($"opening station: '{newStation.ToString}'", DebugMode.Normal, DebugIndent.None)

            'setup the selected station in the database
            .MyriadDatabase.RefreshStationSettings(newStation.StationId, .CmdLineSilent)
            .PlayoutSettings.LastStationId = newStation.StationId

            'if the media engine is not specifically specified, then use the default one
            If newMediaEngine Is Nothing Then
                ' Falls back to the shared default engine. CloseStation terminates only engines
                ' that are not this default, so the default outlives every station.
                newMediaEngine = .MediaEngine
            End If

            'Set up the ActiveStations entry for the new station 
            new_aec = New ActiveStationInfo(.MyriadDatabase, newStation, newMediaEngine, My.Application.HardwareManager, My.Application.DirectoryDatabase, Me, .CmdLineSilent)

            'connect onair controls
            If My.Application.AllowedFeatures.OnAirControl And new_aec.OnAir IsNot Nothing Then
                ' The configured lock level and control mode are copied in before the Select
                ' below, so the switch acts on the configured mode, not the object's initial one.
                With new_aec.OnAir
                    'get database settings
                    If My.Application?.PlayoutSettings?.OnAirControl IsNot Nothing Then
                        .LockLevel = My.Application.PlayoutSettings.OnAirControl.LockLevel
                        .ControlMode = My.Application.PlayoutSettings.OnAirControl.ControlMode
                    End If

                    ' Controller-override mode reads the current controller and subscribes to
                    ' database notifications, which CloseStation turns off again. Exclusive mode
                    ' requests control at once.
                    Select Case .ControlMode
                        Case OnAirControl.ControlModeEnum.ControllerBasedOnControllerOverride
                            .ReadCurrentController(True)
                            .RequestDatabaseNotifications()
                        Case OnAirControl.ControlModeEnum.Exclusive
                            .RequestOnAirControl(OnAirControl.RequestReasonEnum.ManuallySelected, My.Application.CmdLineSilent)
                        Case Else
                            'none/uncontrolled/ignored/we dont care 
                    End Select
                End With
                'Note that the OCP connection should be setup before enabling the OnAirLocker
                If Not new_aec.StationInfo.IsTrainingStation Then
                    ' Ocp exists only when on-air control is allowed, OnAir exists and the station
                    ' is not a training station. Otherwise it stays Nothing and the audio engine
                    ' below receives Nothing for it.
                    new_aec.Ocp = New OcpConnection(newStation.StationId) With {
                        .Settings = new_aec.MyriadLog.StationSettings.Ocp
                    }
                    new_aec.Ocp.OnAirControl = new_aec.OnAir
                End If
            End If

            'Note that we should always have a single MyriadNetwork connection in new installations but pre-existing stations may have splits or may not have them (so none)
            If Not new_aec.StationInfo.IsTrainingStation Then
                ' Unlike Ocp, the network link does not depend on the on-air control feature, so
                ' OnAir may be Nothing here.
                new_aec.Network = New MyriadNetConnection(newStation.StationId) With {
                    .Settings = new_aec.MyriadLog.StationSettings.Split
                }
                new_aec.Network.OnAirControl = new_aec.OnAir
            End If

            'If log is enabled, then open the audio engine for the new station
            If My.Application.AllowedFeatures.LogPlayout Then
                ' A training station gets an engine with no Ocp, network, hardware manager or
                ' command processor.
                If Not new_aec.StationInfo.IsTrainingStation Then
                    'Create the audio engine for the station 
                    new_aec.Qae = New QnxtAudioEngine(.MyriadDatabase, newMediaEngine, new_aec.Ocp, new_aec.Network, new_aec.HardwareManager, My.Application.CommandProcessor)
                Else
                    'Create the audio engine for the station 
                    new_aec.Qae = New QnxtAudioEngine(.MyriadDatabase, newMediaEngine, Nothing, Nothing, Nothing, Nothing)
                End If
                With new_aec.Qae
                    .StationId = new_aec.StationInfo.StationId
                    .AppCallback = My.Application
                    .PlayoutSettings = My.Application.PlayoutSettings
                    .SharedSettings = My.Application.SharedSettings
                End With
                ' MyriadLog shares this state object with the engine. CloseStation sets it back to
                ' Nothing.
                new_aec.MyriadLog.QaeState = new_aec.Qae.QaeState
            End If


            If My.Application.AllowedFeatures.ServiceHost Then
                ' Multi-station mode starts a separate host with its own listeners for each
                ' station. Otherwise every station points at the one shared host.
                If PlayoutSettings.MultiStationEnabled Then
                    'create a playout service for the current station
                    new_aec.ServiceHost = New PlayoutSvcHost(PlayoutSettings, new_aec.MyriadDatabase, new_aec.MediaEngine, new_aec.StationInfo.StationId, SmartInfoEngines.GetEngine(new_aec.StationInfo.StationId, new_aec.StationInfo.StationId, .CmdLineSilent))
                    new_aec.ServiceHost.StartupListeners(.CmdLineSilent)
                Else
                    're-use the single instance of the playout service host
                    new_aec.ServiceHost = My.Application.SharedPlayoutServiceHost
                End If
            End If

            'Override station connection settings from the command line
            If new_aec.MyriadLog IsNot Nothing Then
                With new_aec.MyriadLog.StationSettings
                    ' Val gives 0 for a missing or non-numeric value, so "/OCPPort=abc" leaves the
                    ' port alone. "/OCPPort=5000" forces 5000.
                    Dim ocp_address As String = GetStringSection2(Environment.CommandLine, "/OCPAddress", "=", False, " ", True)
                    Dim ocp_port As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/OCPPort", "=", False, " ", True)))

                    If ocp_address > "" Then
                        .Ocp.ForceComputerAddress = ocp_address
                    End If
                    ' Only a positive OCP port overrides the setting.
                    If ocp_port > 0 Then
                        .Ocp.ForceComputerPort = ocp_port
                    End If
                    ' A case-insensitive substring match anywhere on the command line, so any
                    ' argument that contains "/NoOcp" disables OCP.
                    If Environment.CommandLine.IndexOf("/NoOcp", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        .Ocp.ForceDisabled = True
                    End If

                    Dim myriad_network_address As String = GetStringSection2(Environment.CommandLine, "/MyriadNetworkAddress", "=", False, " ", True)
                    Dim myriad_network_port As Integer = CInt(Val(GetStringSection2(Environment.CommandLine, "/MyriadNetworkPort", "=", False, " ", True)))

                    If myriad_network_address > "" Then
                        .Split.ForceComputerAddress = myriad_network_address
                    End If
                    ' Any non-zero value overrides the network port, negative values included.
                    If myriad_network_port <> 0 Then
                        .Split.ForceComputerPort = myriad_network_port
                    End If
                    If Environment.CommandLine.IndexOf("/NoMyriadNetwork", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        .Split.ForceDisabled = True
                    End If

                End With
            End If

            .AddActiveStation(new_aec)          'Added entry at end of ActiveStations collection - so that the new station is the current station

            'Update the UI with station changes 
            .AllMainWindows.ForEach(Sub(imw) imw.Application_OnStationOpened(new_aec))

            'make all the tiles aware of the new station   
            If My.Application?.ActiveTiles IsNot Nothing Then
                ' Only database tiles are visited. A station or Qae tile that is not also a
                ' database tile is never told about the new station.
                Dim tileList = My.Application.ActiveTiles.Where(Function(t) TypeOf t Is IViewTileDatabaseBasic OrElse TypeOf t Is IViewTileDatabase).ToList()
                If tileList IsNot Nothing AndAlso tileList.Count > 0 Then
                    For Each t As Object In tileList
                        Dim iVTTile = TryCast(t, IViewTileStation)
                        If iVTTile IsNot Nothing Then
                            ' Only tiles not locked to a station (-1) follow the newly opened
                            ' station. Locked tiles keep their station.
                            If iVTTile.LockToStationId = -1 Then
                                'within a multi-station tile, set the station selected to the new station 
                                iVTTile.StationId = new_aec.StationInfo.StationId 'opens the station selected when the station selector is used 
                            End If
                        End If
                        'pass in the qae for the tile
                        Dim qaeTile = TryCast(t, IViewTileQae)
                        If qaeTile IsNot Nothing Then
                            'if this is the qae tile for this station, then notify it that the qae has opened
                            If qaeTile.StationId = new_aec.StationInfo.StationId Then
                                qaeTile.Qae = new_aec.Qae
                            End If
                        End If
                    Next
                End If
            End If

            If My.Application.AllowedFeatures.ServiceHost AndAlso SharedPlayoutServiceHost IsNot Nothing Then
                ' Sent after AddActiveStation, so the station is already in ActiveStations when
                ' the host announces it.
                SharedPlayoutServiceHost.SendStationOpened(newStation)
            End If

            UpdateLicenseManagerAppData()

            ' In silent command-line mode message boxes stay suppressed. CloseStation always turns
            ' suppression back on.
            If Not .CmdLineSilent Then
                .SuppressApplicationMessageBoxes = False
            End If
        End With

        ExitMethod2(DebugMode.Normal, "Completed")
        Return True

    End Function

    ''' <summary>
    ''' Closes the specified station
    ''' </summary>
    ''' <param name="activeStation">the station to close - => ActiveStations(current_station_id)</param>
    ''' <param name="reason">the reason the station is being closed</param>
    ''' <param name="shuttingDown">indicates that the application is shutting down</param>
    Friend Function CloseStation(activeStation As ActiveStationInfo, reason As CloseStationReasonEnum, shuttingDown As Boolean) As Boolean
        ' Returns False only for Nothing. Closing a station that is not open returns True.
        EnterMethod2(DebugMode.Normal, "")

        If activeStation Is Nothing Then
            ExitMethod2(DebugMode.Normal, "Not a valid station")
            Return False
        End If

        Dim app = My.Application

        ' Tracked before the open check, so a close request for a station that is not open is
        ' still recorded.
        app.AppMetrics.TrackEvent("CloseStation", Metrics.GetPropertiesFromPairsArray("reason", reason.ToString()), Nothing)

        If Not app.ActiveStations.ContainsKey(activeStation.StationInfo.StationId) Then
            ExitMethod2(DebugMode.Normal, "station not open")
            Return True
        End If

        'notify all main windows that this station is about to close
        app.AllMainWindows.ForEach(Sub(imw) imw.Application_BeforeStationClosed(activeStation))

        'close all segue windows 
        For Each openWindow As Window In app.Windows
            ' Every segue editor window is closed, whichever station it belongs to.
            Dim segueEditor = TryCast(openWindow, SegueEditorWindow)
            If segueEditor IsNot Nothing Then
                openWindow.Close()
            End If
        Next

        ' The engine is stopped before Ocp and Network shut down, the reverse of creation, because
        ' it was built with those connections.
        With activeStation
            'terminate the audio engine for the active station (close qae)
            If .Qae IsNot Nothing Then
                ' Standby and termination happen only for a running engine. The references are
                ' cleared either way.
                If .Qae.QaeState.IsRunning Then
                    .Qae.ChangeToStandbyMode(IQae.ChangeModeReasonEnum.ApplicationExiting, True)
                    .Qae.TerminateQae()
                End If
                .MyriadLog.QaeState = Nothing
                .Qae = Nothing
            End If

            If .Ocp IsNot Nothing Then
                .Ocp.Shutdown()
                .Ocp = Nothing
            End If

            If .Network IsNot Nothing Then
                .Network.Shutdown()
                .Network = Nothing
            End If

            If .OnAir IsNot Nothing Then
                With .OnAir
                    ' Control is released only if this application holds it. Notifications
                    ' requested in OpenStation are turned off.
                    If .IsController Then
                        .ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.TakenOff, False)
                    End If
                    .DatabaseNotificationsEnabled = False 'turn off db change notifications 
                End With
                .OnAir = Nothing
            End If

            'terminate the media engine for the active station
            'NOTE: All media engines except the default Media Engine (My.Application.MediaEngine) must be uninitialised and closed
            If .MediaEngine IsNot My.Application.MediaEngine Then
                TerminateMediaEngine(.MediaEngine)
                .MediaEngine = Nothing
            End If

            .CloseConnections()
        End With

        If My.Application.AllowedFeatures.ServiceHost AndAlso SharedPlayoutServiceHost IsNot Nothing Then
            SharedPlayoutServiceHost.SendStationClosed(activeStation.StationInfo.StationId)
        End If

        ' Removed after the host is told and before the tiles and windows update, so they no
        ' longer find the station in ActiveStations.
        app.RemoveActiveStation(activeStation.StationInfo.StationId)

        'remove current station from station selected tile
        If My.Application?.ActiveTiles IsNot Nothing Then
            Dim tileList = My.Application.ActiveTiles.Where(Function(t) TypeOf t Is IViewTileDatabaseBasic OrElse TypeOf t Is IViewTileDatabase).ToList
            If tileList IsNot Nothing AndAlso tileList.Count > 0 Then
                For Each t As Object In tileList
                    'remove the qae from the qae tile
                    Dim qaeTile = TryCast(t, IViewTileQae)
                    If qaeTile IsNot Nothing Then
                        'if this is the qae tile for this station, then notify it that the qae has closed
                        If qaeTile.StationId = activeStation.StationInfo.StationId Then
                            qaeTile.Qae = Nothing
                        End If
                    End If

                    Dim stationTile = TryCast(t, IViewTileStation)
                    If stationTile IsNot Nothing Then
                        'set the station of tiles showing the closed station to -1 
                        If stationTile.StationId = activeStation.StationInfo.StationId Then
                            ' -1 is the "no station" value. Tiles showing other stations are left
                            ' as they are.
                            stationTile.StationId = -1  'closes the station when the station selector is used
                        End If
                    End If
                Next
            End If
        End If

        app.AllMainWindows.ForEach(Sub(imw) imw.Application_OnStationClosed(activeStation))

        UpdateLicenseManagerAppData()
        ' Set after every close, even while other stations stay open. The next non-silent
        ' OpenStation clears it.
        app.SuppressApplicationMessageBoxes = True

        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    Private Sub _AppTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _AppTimer.Elapsed
        ' The stopwatch is created only at the end of the first send, so the first tick always
        ' sends with reason "firstRun".
        Dim isFirstRun As Boolean = _TimeSinceLastStatisticsStopwatch Is Nothing
        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            Dim diag = New Dictionary(Of String, String)
            If isFirstRun Then
                diag.Add("reason", "firstRun")
            Else
                diag.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(diag)
        End If

        'clean up old debug log files
        If DebugEnabled And (_LastDebugCleanupDateUtc = DateTime.MinValue Or DateTime.UtcNow.Date > _LastDebugCleanupDateUtc) Then
            ' Cleanup waits until past minute 8 of the hour. A first tick at 00:05 UTC skips it
            ' and one at 00:09 runs it. The date is stored before the cleanup starts, so it is not
            ' started again that day even if it fails.
            If DateTime.UtcNow.Minute > 8 Then
                'only do this once per day
                _LastDebugCleanupDateUtc = DateTime.UtcNow.Date
                CleanupAsync()
            End If
        End If

        'periodic processing for each of the active stations
        For Each activeStation In ActiveStations.Values
            ' Per-station processing runs on every tick, whether or not statistics were sent.
            activeStation.AppPeriodicTimerTick()
        Next

        ' The timer is started again at the end of every tick.
        _AppTimer.Start()
    End Sub

    ''' <summary>
    ''' Sends one or more analytic events for this application including runtime statistics
    ''' </summary>
    ''' <param name="sharedProps">One or more properties (key/value pairs) that should be attached to each event</param>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        ' Skips a call made while an earlier one is still running.
        If _SendStatsInProgress Then
            Return
        End If
        _SendStatsInProgress = True

        ' The stopwatch is paused during the send and restarted at the end, so STATS_INTERVAL
        ' counts from the end of the last send.
        If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

        'Database
        If MyriadDatabase IsNot Nothing Then
            ' A copy, so keys added here do not leak into sharedProps, which every other event
            ' below reuses.
            Dim myDbProps = New Dictionary(Of String, String)(sharedProps)
            Dim myDbMetrics = New Dictionary(Of String, Double)

            myDbMetrics("numberOpenStations") = My.Application.ActiveStations.Count

            If LicenseManager IsNot Nothing Then
                If LicenseManager.IsEvaluationLicense Then
                    myDbProps("licenseType") = "evaluation"
                Else
                    myDbProps("licenseType") = My.Application.AllowedFeatures.LicenseType.ToString()
                End If

            Else
                myDbProps("licenseType") = "none"
            End If

            myDbMetrics("maximumNumberQae") = My.Application.AllowedFeatures.MaximumNumberQae
            myDbMetrics("maximumNumberSplits") = My.Application.AllowedFeatures.MaximumNumberSplits

            MyriadDatabase.SendDatabaseStatisticsAsync(myDbProps, True)

            For Each pair As KeyValuePair(Of Integer, ActiveStationInfo) In My.Application.ActiveStations
                MyriadDatabase.SendStationStatisticsAsync(pair.Key, myDbProps, True)
            Next

            If My.Application.ActiveStations.Count > 0 Then
                ' Only the first station's connection and engine status goes into App.Statistics.
                ' With several stations open, the rest are not reported here.
                Dim iSxn As ActiveStationInfo = My.Application.ActiveStations.Values.First
                ' note that in the base case there is only one ActiveStationInfo

                With iSxn

                    If iSxn.OnAir IsNot Nothing Then
                        With .OnAir
                            myDbProps("onAirControlStatus") = .Status.ToString()
                        End With
                    Else
                        myDbProps("onAirControlStatus") = "notAvailable"
                    End If

                    If iSxn.Ocp IsNot Nothing Then
                        With .Ocp
                            myDbProps("ocpConnectionStatus") = .Status.ToString()
                        End With
                    Else
                        myDbProps("ocpConnectionStatus") = "notAvailable"
                    End If

                    If iSxn.Network IsNot Nothing Then
                        With .Network
                            myDbProps("myriadNetworkConnectionStatus") = .Status.ToString()
                        End With
                    Else
                        myDbProps("myriadNetworkConnectionStatus") = "notAvailable"
                    End If

                    If iSxn.Qae IsNot Nothing Then
                        With .Qae
                            myDbProps("qaeMode") = .QaeState.Mode.ToString()
                            myDbProps("qaeIsRunning") = .QaeState.IsRunning.ToString()

                            ' The engine's own metrics get only the shared properties, not the
                            ' status keys added above.
                            .SendMetrics(True, sharedProps)
                        End With
                    Else
                        myDbProps("qaeMode") = "notAvailable"
                        myDbProps("qaeIsRunning") = "notAvailable"
                    End If
                End With
            End If

            AppMetrics.TrackEvent("App.Statistics", myDbProps, myDbMetrics)
        End If

        If DirectoryDatabase IsNot Nothing Then
            With DirectoryDatabase
                Dim myDbProps = New Dictionary(Of String, String)(sharedProps)
                Dim myDbMetrics = New Dictionary(Of String, Double)

                .SendDatabaseStatisticsAsync(myDbProps, True)

                .SendMetrics(True, sharedProps)
            End With
        End If

        'Send the application settings as an event
        Dim settingsProps = New Dictionary(Of String, String)(sharedProps)
        Dim settingsMetrics = New Dictionary(Of String, Double)
        PlayoutSettings.FillMetricsStatistics(settingsProps, settingsMetrics)
        SharedSettings.FillMetricsStatistics(settingsProps, settingsMetrics)
        AppMetrics.TrackEvent("App.Settings", settingsProps, settingsMetrics)

        If MainPlayoutWindow?.LayoutManager?.ActiveLayout IsNot Nothing Then
            MainPlayoutWindow.LayoutManager.ActiveLayout.SendMetricsStatistics("ActiveLayout", sharedProps)
        End If

        If _MediaEngine IsNot Nothing Then
            With _MediaEngine
                .SendMetricsStatistics(sharedProps)
                .SendMetrics(True, sharedProps)
            End With
        End If

        If HardwareManager IsNot Nothing Then
            HardwareManager.SendMetricsStatistics(sharedProps)
        End If

        If My.Application.MyriadDatabase?.DatabaseSettings IsNot Nothing Then
            Dim previousSend = My.Application.MyriadDatabase.DatabaseSettings.LastSettingsSummarisedUtc
            ' Compares UTC calendar dates. A last summary at 23:50 yesterday qualifies at 00:10
            ' today, while one at 00:05 today does not.
            If DateTime.UtcNow.Date > previousSend.Date Then
                My.Application.MyriadDatabase.DatabaseSettings.SendDatabaseSettingsMetrics(sharedProps)
                For Each iSxn In My.Application.ActiveStations.Values
                    If iSxn?.MyriadLog?.StationSettings IsNot Nothing Then
                        iSxn.MyriadLog.StationSettings.SendStationSettingsMetrics(sharedProps)
                    End If
                Next
            End If
        End If

        ' Created only after a full first send. From then on it is restarted after each send.
        If _TimeSinceLastStatisticsStopwatch Is Nothing Then
            _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
        Else
            _TimeSinceLastStatisticsStopwatch.Restart()
        End If

        _SendStatsInProgress = False
    End Sub

#End Region

End Class

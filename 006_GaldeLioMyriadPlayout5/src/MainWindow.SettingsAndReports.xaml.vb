' Reapplies station connection settings and exposes the Prism DelegateCommands behind the main
' window's settings, licensing, media browser and report actions. Each command pairs an execute
' method with a can-execute method; those without one are always enabled. The settings dialogs are
' modal, and changes are acted on only when the dialog returns True: a save event goes to the
' directory database when one is open, and the playout dialog also copies its edited values into
' the live settings and running objects. The two scheduled log reports follow one flow: ask for a
' local date/time range, convert it to UTC, run the report against the first active station's log,
' and point the report's item-open callback at this window.
Option Explicit On

Imports System.Windows
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Licensing5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayoutCore5
Imports Prism.Commands

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDropTarget, IMainWindow

    ''' <summary>
    ''' Copies the station's now-playing counts into static fields of MyriadNetConnectionBase, then
    ''' rebuilds the Ocp and Network connections, refreshes the internet services of every smart
    ''' info engine, and resets the schedule-ahead check. Does nothing when the station or its
    ''' ActiveStationInfo is null.
    ''' </summary>
    Private Sub LoadStationSettings(ByVal activeStation As MainWindowActiveStation)
        If activeStation?.ActiveStationInfo Is Nothing Then Exit Sub
        With activeStation.ActiveStationInfo
            ' The counts below are static, so every connection uses the values of whichever
            ' station was loaded last. When no shared log is found, the previous values stay in
            ' place.
            Dim myriadLog As ILog = My.Application.MyriadDatabase.GetSharedPlayoutLog(.StationInfo.StationId, False)
            If myriadLog IsNot Nothing Then
                MyriadNetConnectionBase.SendNextItemsCount =
                    myriadLog.StationSettings.NowPlaying.SendNextItemsCount
                MyriadNetConnectionBase.NumberHoursToCheck =
                    myriadLog.StationSettings.NowPlaying.NumberHoursToCheck
            End If
            If .Ocp IsNot Nothing Then
                With .Ocp
                    ' The connection is always released first and requested again only when it is
                    ' effectively enabled and this station is the on-air controller. A changed
                    ' setting therefore takes effect, and a disabled or non-controlling connection
                    ' is left closed.
                    .ReleaseConnection()
                    If .Settings.EffectiveEnabled And .OnAirControl.IsController Then
                        .RequestConnection(False)
                    End If
                End With
            End If

            If .Network IsNot Nothing Then
                With .Network
                    .ReleaseConnection()
                    If .Settings.EffectiveEnabled And .OnAirControl.IsController Then
                        .RequestConnection(False)
                    End If
                End With
            End If

            If My.Application.SmartInfoEngines IsNot Nothing Then
                ' Force a refresh to the Downloader and Record server names as there may have been a DNS change
                My.Application.SmartInfoEngines.Engines.Values.ToList.ForEach(
                    Sub(se)
                        ' Null entries in the engine dictionary are skipped.
                        If se IsNot Nothing Then
                            se.SetupInternetServices(False)
                        End If
                    End Sub)
            End If
            ' Runs last, after the connections have been rebuilt.
            .ResetScheduleAheadNextCheckDue()
        End With
    End Sub

#Region "Edit Clock Assignments (etc) Command"

    ''' <summary>
    ''' The command parameter is the station row. The command is enabled only for a non-null station
    ''' and a user allowed to edit schedule clocks.
    ''' </summary>
    Public ReadOnly Property EditClockAssignmentsCommand As New Prism.Commands.DelegateCommand(Of MainWindowActiveStation)(AddressOf ExecuteEditClockAssignments, AddressOf CanExecuteEditClockAssignments)

    Private Function CanExecuteEditClockAssignments(ByVal item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then Return False
        ' Comparing with = True makes a null user, permission set or General section count as no
        ' permission, because a null Boolean? comparison is never True.
        If CurrentUser?.MyriadPermissions?.General?.CanEditScheduleClocks = True Then
            Return True
        End If
        Return False
    End Function

    Private Sub ExecuteEditClockAssignments(ByVal item As MainWindowActiveStation)
        Dim activeStation As ActiveStationInfo = item?.ActiveStationInfo

        If activeStation Is Nothing Then Exit Sub
        ' A child station's scheduling belongs to its parent, so editing is refused. If the parent
        ' is not found in the station collection, the message shows its numeric ID instead of its
        ' name.
        If activeStation.StationInfo.ParentStationId.HasValue Then
            Dim parentDescription As String
            Dim parentStation = _MyriadDatabase.Stations(activeStation.StationInfo.ParentStationId.Value)
            If parentStation IsNot Nothing Then
                parentDescription = String.Format("'{0}'", parentStation.StationName)
            Else
                parentDescription = String.Format("Station ID: {0}", activeStation.StationInfo.ParentStationId.Value)
            End If
            MessageBox.Show(String.Format("You cannot edit the Clock Assignments here because this Station is a child of {0}, so all of it's scheduling settings are controlled from there.", parentDescription) &
                            vbLf & vbLf & "You will need to change to that Station to edit the Clock Assignments",
                            GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' Find out if there is an open ClockAssignmentSetWindow window that is already for this station, and if so use it
        Dim clockAssignmentSetWindow As Schedule.ClockAssignmentSetWindow =
            (From w As Object In Application.Current.Windows Where TypeOf w Is Schedule.ClockAssignmentSetWindow Select DirectCast(w, Schedule.ClockAssignmentSetWindow)).FirstOrDefault(Function(w) w.Station.StationId = activeStation.StationInfo.StationId)
        ' Windows are matched by StationId, so each station has at most one window opened from
        ' here, and a repeat request only brings it forward. Exceptions from Focus or Activate are
        ' swallowed.
        If clockAssignmentSetWindow IsNot Nothing Then
            Try
                clockAssignmentSetWindow.Focus()
                clockAssignmentSetWindow.Activate()
            Catch ex As Exception
                ' Maybe something closed it?
            End Try
        Else
            ' Window isn't already active - display a new one
            My.Application.MyriadDatabase.ScheduleStorage.ReadAttributes(activeStation.StationInfo.FamilyStationId, False)
            ' The schedule attributes read just above are keyed by FamilyStationId, not StationId.
            ' The new window is owned by this one and shown modeless, so the main window stays
            ' usable.
            Dim caw = New Schedule.ClockAssignmentSetWindow(My.Application.MyriadDatabase, activeStation.StationInfo)
            caw.Owner = Me
            caw.Show()
        End If
    End Sub

#End Region

#Region "Color Test"

    Private Sub ColorTestButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ColorTestButton.Click
        ' Toggles the skin: Dark switches to Regular, and any other skin switches to Dark.
        If Application.Skin = Application.SkinEnum.Dark Then
            My.Application.ChangeSkin(Application.SkinEnum.Regular)
        Else
            My.Application.ChangeSkin(Application.SkinEnum.Dark)
        End If

    End Sub

#End Region

#Region "ResetXKeys"

    Private Sub ResetXKeysButton_Click(sender As Object, e As RoutedEventArgs) Handles ResetXKeysButton.Click
        ' The null-conditional call does nothing when XKeysHandler is null. True is passed to
        ' SetupButtons.
        My.Application.XKeysHandler?.SetupButtons(True)
    End Sub

#End Region

#Region "Test Login/Out, Change Layout and Smart Info"

    ''' <summary>
    ''' Each of these handlers only clears the matching running flag when its toggle button is
    ''' unchecked.
    ''' </summary>
    Private Sub TestLoginOutButton_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestLoginOutButton.Unchecked
        _LoginOutTestRunning = False
    End Sub

    Private Sub TestChangeLayoutButton_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) _
        Handles TestChangeLayoutButton.Unchecked
        _ChangeLayoutTestRunning = False
    End Sub

    Private Sub TestSmartInfoButton_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) _
        Handles TestSmartInfoButton.Unchecked
        _SmartInfoTestRunning = False
    End Sub

    Private Sub TestRibbonLeakButton_Unchecked(sender As Object, e As RoutedEventArgs) _
        Handles TestRibbonLeakButton.Unchecked
        _RibbonLeakTestRunning = False
    End Sub

#End Region

#Region "Playout Settings"

    Private Function CanExecuteEditPlayoutSettings() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens the playout settings dialog for the current profile. Only on OK is a subset of the
    ''' edited values applied live: keyboard, smart info, on-air control, command processor
    ''' connections, logging and directory options. The message tells the user that other changes
    ''' may need a restart.
    ''' </summary>
    Private Sub ExecuteEditPlayoutSettings()
        Dim dw = New PlayoutSettingsWindow(My.Application.PlayoutSettings.ProfileName,
                                           PlayoutSettingsWindow.DisplaySettingsFlags.Normal)
        ' ShowDialog returns Boolean?. A False or null result skips everything below.
        If dw.ShowDialog() Then

            If My.Application.DirectoryDatabase IsNot Nothing Then
                ' Records a successful save of the playout app settings, with the numeric event
                ' code passed as given. Skipped when no directory database is open.
                My.Application.AddEventToDirectoryAsync(New Directory5.EventItem(2001,
                                                                                 (CInt(Directory5.EventItem.ConfigSaveTypeEnum.
                                                                                  AppSettings_Playout)), "",
                                                                                 Directory5.EventItem.DirectoryEventStatusEnum.
                                                                                  Success))
            End If
            MessageBox.Show(
                "You may need to restart Myriad for any File Location, Media Engine, Mixer or Remote Connection changes to take effect",
                GetApplicationTitle(), MessageBoxButton.OK,
                MessageBoxImage.Information)

            If My.Application IsNot Nothing Then
                With My.Application.PlayoutSettings
                    ' Values are assigned one by one into the existing
                    ' My.Application.PlayoutSettings object instead of replacing it. Any code
                    ' holding that object sees the new values.
                    .Keyboard.UseLegacyPlayerShortcuts = dw.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts

                    With .SmartInfo
                        Dim newSettings = dw.PlayoutSettings.SmartInfo
                        .DownloadItemInformation = newSettings.DownloadItemInformation
                        .AlwaysLoadInformation = newSettings.AlwaysLoadInformation

                        ' Force a refresh
                        If My.Application.SmartInfoEngines IsNot Nothing Then
                            ' Each engine's download manager receives the new store and enable
                            ' flags at once, with no restart needed.
                            My.Application.SmartInfoEngines.Engines.Values.ToList.ForEach(
                                Sub(se)
                                    se.DownloadManager.StoreItemInfo = .DownloadItemInformation
                                    se.DownloadManager.ItemInfoEnabled = .AlwaysLoadInformation
                                End Sub)
                        End If
                    End With

                    With .OnAirControl
                        Dim newSettings = dw.PlayoutSettings.OnAirControl
                        .ControlMode = newSettings.ControlMode
                        .LockLevel = newSettings.LockLevel
                        .TakeAtLogStart = newSettings.TakeAtLogStart
                        ' Update this for existing active stations that are already playing out
                        For Each activeStation In My.Application.ActiveStations.Values
                            If activeStation?.Qae Is Nothing Then Continue For
                            activeStation.Qae.OnAirControl.ControlMode = .ControlMode
                            activeStation.Qae.OnAirControl.LockLevel = .LockLevel
                            ' Off releases and On requests on-air control, in both cases with
                            ' Operator as the reason. Any other mode changes the stored mode but
                            ' leaves current control as it is.
                            Select Case .ControlMode
                                Case MyriadDatabaseCore5.OnAirControl.ControlModeEnum.Off
                                    activeStation.Qae.OnAirControl.ReleaseOnAirControl(
                                        MyriadDatabaseCore5.OnAirControl.ReleaseReasonEnum.
                                            Operator, False)
                                Case MyriadDatabaseCore5.OnAirControl.ControlModeEnum.On
                                    activeStation.Qae.OnAirControl.RequestOnAirControl(
                                        MyriadDatabaseCore5.OnAirControl.RequestReasonEnum.
                                            Operator, False)
                            End Select
                        Next
                    End With

                    With .Connections
                        Dim newSettings = dw.PlayoutSettings.Connections
                        .CmdProcessorTcpListenerEnabled = newSettings.CmdProcessorTcpListenerEnabled
                        .CmdProcessorTcpListenerPort = newSettings.CmdProcessorTcpListenerPort
                        .CmdProcessorUdpListenerEnabled = newSettings.CmdProcessorUdpListenerEnabled
                        .CmdProcessorUdpListenerPort = newSettings.CmdProcessorUdpListenerPort
                        .CmdProcessorSerialPortEnabled = newSettings.CmdProcessorSerialPortEnabled
                        .CmdProcessorSerialPort = newSettings.CmdProcessorSerialPort
                        ' Each channel (TCP listener, UDP client, serial port) is started or
                        ' stopped to match its enabled flag. Without a command processor, only the
                        ' stored settings change.
                        If My.Application.CommandProcessor IsNot Nothing Then
                            If .CmdProcessorTcpListenerEnabled Then
                                ' TimeSpan.FromMilliseconds(-1) is the .NET infinite timeout
                                ' value.
                                My.Application.CommandProcessor.StartTcpListener(.CmdProcessorTcpListenerPort,
                                                                                 TimeSpan.FromMilliseconds(-1))
                            Else
                                My.Application.CommandProcessor.StopTcpListener()
                            End If
                            If .CmdProcessorUdpListenerEnabled Then
                                My.Application.CommandProcessor.StartUdpClient(.CmdProcessorUdpListenerPort)
                            Else
                                My.Application.CommandProcessor.StopUdpClient()
                            End If
                            If .CmdProcessorSerialPortEnabled Then
                                My.Application.CommandProcessor.StartSerialConnection(
                                    .CmdProcessorSerialPort)
                            Else
                                My.Application.CommandProcessor.StopSerialConnection()
                            End If
                        End If
                    End With

                    With .Logging
                        .LogGoPressesInDirectory = dw.PlayoutSettings.Logging.LogGoPressesInDirectory
                    End With

                    With .Directory
                        .RememberLastLoginName = dw.PlayoutSettings.Directory.RememberLastLoginName
                        .AllowCustomisation = dw.PlayoutSettings.Directory.AllowCustomisation
                        .AttemptAutoLoginOnStartup = dw.PlayoutSettings.Directory.AttemptAutoLoginOnStartup
                        .OnlyLoggedInUsersCanQuit = dw.PlayoutSettings.Directory.OnlyLoggedInUsersCanQuit
                    End With

                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Relaxed delegate conversion lets the parameterless execute and can-execute methods ignore
    ''' the MainWindow command parameter.
    ''' </summary>
    Public Property PlayoutSettingsCommand As New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditPlayoutSettings, AddressOf CanExecuteEditPlayoutSettings)

#End Region

#Region "Edit MediaEngine Settings"

    Public Property MediaEngineSettingsCommand As New DelegateCommand(Of MainWindow)(AddressOf ExecuteEditMediaEngineSettings, AddressOf CanExecuteEditMediaEngineSettings)

    Private Function CanExecuteEditMediaEngineSettings() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' For remote players, the current player list and player orders are handed to the dialog. For
    ''' any other player type, the params are left at their defaults.
    ''' </summary>
    Private Sub ExecuteEditMediaEngineSettings()
        Dim params = New MediaEngineSettingsWindow.SettingsWindowParams
        With My.Application.MediaEngine
            If .PlayersType = MediaEngine.PlayerTypeEnum.Remote Then
                params.RemotePlayers = .Settings.Players
                params.RemotePlayerOrders = .Settings.PlayerOrders
            End If
        End With
        Dim ss = New MediaEngineSettingsWindow(MediaEngineSettings.LoadProfileAppTypeEnum.Playout, params,
                                               My.Application.MediaEngine.Settings.ProfileName, "")
        ss.Owner = Me
        ' Nothing is applied live here: on OK, only the save event is logged and a restart is
        ' suggested.
        If ss.ShowDialog() Then
            If My.Application.DirectoryDatabase IsNot Nothing Then
                My.Application.AddEventToDirectoryAsync(New Directory5.EventItem(2001,
                                                                                 (CInt(Directory5.EventItem.ConfigSaveTypeEnum.
                                                                                 MediaEngineSettings)), "",
                                                                                 Directory5.EventItem.DirectoryEventStatusEnum.
                                                                                 Success))
            End If
            MessageBox.Show("You may need to restart this application for any changes to take effect",
                            GetApplicationTitle(),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

#End Region

#Region "Ribbon Backstage commands"

    Public ReadOnly Property DisplayLicensingCommand As New Prism.Commands.DelegateCommand(AddressOf DisplayLicenseManager, AddressOf CanDisplayLicenseManager)

    ''' <summary>
    ''' Requires a logged-in user whose General permissions allow editing application settings.
    ''' </summary>
    Private Function CanDisplayLicenseManager() As Boolean
        If CurrentUser Is Nothing Then Return False
        Return CurrentUser?.MyriadPermissions?.General?.CanEditApplicationSettings
    End Function

    ''' <summary>
    ''' Shows the license dialog modally, then checks the license type. If it is None, the exit flag
    ''' is set and the application shuts down with exit code 97.
    ''' </summary>
    Private Sub DisplayLicenseManager()
        Dim lw = New Licensing5.WPF.LicenseDetailsWindow(My.Application.LicenseManager, My.Application.LicensedAppDetails)
        lw.Owner = Me
        lw.ShowDialog()
        ' The license state is read only after the modal dialog has closed.
        If My.Application?.LicenseManager Is Nothing Then Exit Sub
        If My.Application.LicenseManager.LicenseType = GaldeLio.Licensing5.WPF.LicenseTypeEnum.None Then
            ' If we fell out here because our license has been revoked
            My.Application.ExitInProgress = True
            Application.Current.Shutdown(97)
        End If
    End Sub

    Public ReadOnly Property DisplayMediaBrowserCommand As New Prism.Commands.DelegateCommand(AddressOf DisplayMediaBrowser)

#End Region

#Region "MediaBrowser Window"

    Private Sub DisplayMediaBrowser()
        ' Opens the shared media browser for audio content, owned by this window and using the
        ' current user. The two zero arguments are passed as given.
        DbCoreShared.ShowSharedMediaBrowser(My.Application.MyriadDatabase, 0, My.Application.CurrentUser, Me, 0,
                                            MediaItem.ContentTypesEnum.Audio)
    End Sub

#End Region

#Region "Play Logs report"
    Public ReadOnly Property DisplayPlayLogsReportCommand As New Prism.Commands.DelegateCommand(AddressOf DisplayPlayLogsReport)

    Private Sub DisplayPlayLogsReport()
        ' Both report windows are logged to the window watcher, owned by and centred over this
        ' window, and shown modeless.
        _WindowWatcher.TrackEvent("DisplayPlayLogsReport")
        Dim pw = New PlayLogsReportWindow
        pw.Owner = Me
        HelperWpf.CenterOverElement(pw, Me)
        pw.Show()
    End Sub

#End Region

#Region "Media Report"

    Public ReadOnly Property DisplayMediaReportCommand As New Prism.Commands.DelegateCommand(AddressOf DisplayMediaReport, AddressOf CanExecuteDisplayMediaReport)

    Private Function CanExecuteDisplayMediaReport() As Boolean
        Return True
    End Function

    Private Sub DisplayMediaReport()
        _WindowWatcher.TrackEvent("DisplayMediaReport")
        Dim mw = New MediaReportWindow(MyriadDatabase, 0)
        mw.Owner = Me
        HelperWpf.CenterOverElement(mw, Me)
        ' Tile preferences come from the application's stored media report preferences and are set
        ' before the window is shown.
        mw.MediaLibraryControl.TilePreferences = My.Application.MediaReportWindowPreferences
        mw.Show()
    End Sub

#End Region

#Region "ReportWithNoParams Schedule Warnings report"

    Public ReadOnly Property RunScheduleWarningsReportCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteRunScheduleWarningsReport, AddressOf CanExecuteRunScheduleWarningsReport)

    Private Function CanExecuteRunScheduleWarningsReport() As Boolean
        ' Enabled only while at least one station is active, because the report runs on the first
        ' active station.
        Return ActiveStations.Count > 0
    End Function

    Private Sub ExecuteRunScheduleWarningsReport()
        Const methodName As String = "ExecuteRunScheduleWarningsReport"

        ___BRDebug.EnterMethod2(DebugMode.Normal, "", methodName)

        ' The default range runs from the start of the current hour to 23:59:59 of the same day.
        ' For example, at 14:37 the dialog opens at 14:00 to 23:59:59. The dialog is limited to
        ' whole hours.
        Dim startDate = Date.Now.Date.AddHours(Date.Now.Hour)
        Dim endDate = startDate.Date.Add(New TimeSpan(23, 59, 59))
        Dim wp = New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        If Not SelectDateTimeRangeWindow.Show(Me, startDate, endDate, "Run Scheduled Log warnings report",
                                              "Select date/time", wp) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "User cancelled date selection", methodName)
            Exit Sub
        End If

        ' Marking both values Local makes ToUniversalTime shift them by the machine's offset. For
        ' example, 14:00 local in UTC+1 becomes 13:00 UTC.
        startDate = DateTime.SpecifyKind(startDate, DateTimeKind.Local)
        endDate = DateTime.SpecifyKind(endDate, DateTimeKind.Local)

        Try
            ' Only the first active station's log is reported. A non-null report window gets
            ' OpenReportItemHandlerAsync, so items opened from it are handled by this window. Any
            ' exception is reported without being rethrown.
            Dim rw = Reports.ScheduledLog.
                RunScheduleWarningsReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog,
                                          startDate.ToUniversalTime(), endDate.ToUniversalTime(), False)
            If rw IsNot Nothing Then
                rw.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success", methodName)
        Catch ex As Exception
            ___BRDebug.ReportError("displaying the Schedule Warnings Report", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", methodName)
        End Try
    End Sub

#End Region

#Region "ReportWithNoParams Schedule Discrepancies report"

    Public ReadOnly Property RunScheduleDiscrepanciesReportCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteRunScheduleDiscrepanciesReport, AddressOf CanExecuteRunScheduleDiscrepanciesReport)

    Private Function CanExecuteRunScheduleDiscrepanciesReport() As Boolean
        Return ActiveStations.Count > 0
    End Function

    ''' <summary>
    ''' Same flow as the warnings report, except that the discrepancy report also receives the
    ''' database.
    ''' </summary>
    Private Sub ExecuteRunScheduleDiscrepanciesReport()

        Const methodName As String = "ExecuteRunScheduleDiscrepanciesReport"

        ___BRDebug.EnterMethod2(DebugMode.Normal, "", methodName)

        ' Same default range: the current hour up to 23:59:59 today, in whole hours.
        Dim startDate = Date.Now.Date.AddHours(Date.Now.Hour)
        Dim endDate = startDate.Date.Add(New TimeSpan(23, 59, 59))
        Dim wp = New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        If Not SelectDateTimeRangeWindow.Show(Me, startDate, endDate, "Run Scheduled Log Discrepancies report",
                                              "Select date/time", wp) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "User cancelled date selection", methodName)
            Exit Sub
        End If

        startDate = DateTime.SpecifyKind(startDate, DateTimeKind.Local)
        endDate = DateTime.SpecifyKind(endDate, DateTimeKind.Local)

        Try
            ' Runs on the first active station's log with the UTC range. Errors are reported and
            ' logged as Failed without being rethrown.
            Dim rw = Reports.ScheduledLog.RunScheduledLogDiscrepancyReport(
                Me, MyriadDatabase, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog, startDate.ToUniversalTime(),
                endDate.ToUniversalTime(), False)
            If rw IsNot Nothing Then
                rw.OpenReportItemDelegate = AddressOf OpenReportItemHandlerAsync
            End If
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Success", methodName)
        Catch ex As Exception
            ___BRDebug.ReportError("displaying the Schedule Discrepancy Report", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Failed", methodName)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Uses the same rule as the other scheduled log reports: enabled only while at least one
    ''' station is active.
    ''' </summary>
    Public ReadOnly Property RunScheduledHourInfoReportCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteRunScheduledHourInfoReport, AddressOf CanExecuteRunScheduledHourInfoReport)

    Private Function CanExecuteRunScheduledHourInfoReport() As Boolean
        Return ActiveStations.Count > 0
    End Function

End Class

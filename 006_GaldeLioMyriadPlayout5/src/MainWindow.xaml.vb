' Main playout window state: the Myriad database and its media collection, the current user, the
' open station tabs and the window's commands. The MyriadDatabase setter stores the database's
' Media object in a WithEvents field, and its media actions hide the demo pack bar. Login sets
' CurrentUser, applies layout preferences, queries the Media table to decide whether the demo bar
' shows, refreshes command states and adds key bindings. Logout undoes these steps. Station open,
' close and list changes go through DispatchService.Invoke so the UI collections and views change
' on the dispatcher.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Library
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayout5.Microsoft.Windows.Shell
Imports GaldeLio.Smx5
Imports GaldeLio.Directory5
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GongSolutions.Wpf.DragDrop
Imports Prism.Commands
Imports GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBase
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayout5.DesktopAppShared

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, IDropTarget, IMainWindow


#Region "Boilerplate Code"

    ''' <summary>
    ''' Raised by NotifyPropertyChanged so that WPF bindings on this window re-read the named
    ''' property.
    ''' </summary>
    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        ' The event is raised on whatever thread calls this, so callers off the UI thread rely on
        ' WPF's own marshalling of property-change notifications.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "INotifyPropertyChanged Implementation"


#End Region 'INotifyPropertyChanged Implementation

#Region "IMAINWINDOW IMPLEMENTATION"

    Public ReadOnly Property ContainingPanel As Panel Implements IMainWindowBasic.ContainingPanel
        Get
            ' MainGrid is the panel returned to IMainWindowBasic callers as the container for
            ' window content.
            Return MainGrid
        End Get
    End Property

    ''' <summary>
    ''' Raises change notifications for MediaEngine and MediaPlayers, so bindings that were
    ''' evaluated before those objects existed read them again.
    ''' </summary>
    Private Sub SetupWindow() Implements IMainWindowBasic.SetupWindow
        EnterMethod()

        Append("Notifying mediaEngine/Players/PlayersViewModel objects ready", DebugMode.Normal, DebugIndent.None)
        NotifyPropertyChanged("MediaEngine")
        NotifyPropertyChanged("MediaPlayers")

        ExitMethod("Success")
    End Sub

    Private _MyriadDatabase As MyriadDatabase

    Public Property MyriadDatabase As MyriadDatabase Implements IMainWindowBasic.MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' Assigns only when nothing is stored yet or the value differs. While the field is
            ' Nothing, assigning Nothing again still passes this test and raises the notification.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                ' Because _MyriadMedia is declared WithEvents, this assignment detaches the
                ' ActionEvent handler from the previous Media object and attaches it to the new
                ' one. A Nothing database leaves no media and no handler.
                _MyriadMedia = _MyriadDatabase?.Media
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    Private WithEvents _MyriadMedia As MyriadMedia

    ''' <summary>
    ''' Hides the demo pack bar when the media collection is replaced or checked for file errors or
    ''' orphaned records. Other actions leave the bar unchanged.
    ''' </summary>
    Private Sub _MyriadMedia_ActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs) Handles _MyriadMedia.ActionEvent
        Select Case e.Action
            Case MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.ReplaceCollection,
                MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.CheckMediaFileErrors,
                MyriadMedia.MyriadMediaEventArgsBase.ActionFlags.CheckOrphanedMediaRecords
                IsDemoPackBarVisible = False
        End Select
    End Sub

#Region "Dynamic 'Status Bar' - Maybe move to seperate window eventually"
#End Region

    ''' <summary>
    ''' Backing value for IsDemoPackBarVisible, written by login, logout and media action handling.
    ''' </summary>
    Private _IsDemoPackBarVisible As Boolean
#Region "Command 'Properties' - Need to be here to allow bindings to be set up after each menu created in XAML"

#Region "File Menu"
#End Region

#Region "Live Read Scripts Menu"

    ''' <summary>
    ''' Stores the list of current Live Read scripts
    ''' </summary>
    Private _LiveReadScripts As List(Of LiveReadScriptInfo)

#End Region 'Live Read Scripts Menu

#Region "Stations Menu"




#End Region

#Region "Setting Menu"

#End Region 'Settings Menu

#Region "Tools Menu"

#End Region

#End Region 'Command 'Properties'

#Region "Login/out tests"

    Private _LoginOutTestRunning As Boolean
    Private _ChangeLayoutTestRunning As Boolean
    Private _SmartInfoTestRunning As Boolean
    Private _RibbonLeakTestRunning As Boolean

#End Region

#End Region 'IMAINWINDOW IMPLEMENTATION

#Region "Opening/Closing Stations"

    ''' <summary>
    ''' Builds the station view on the dispatcher. QAE key bindings are enabled only when a user is
    ''' logged in, matching the check in ProcessUserLogin. A Nothing station does nothing, not even
    ''' a title refresh.
    ''' </summary>
    Sub ProcessStationOpened(station As ActiveStationInfo)
        If station IsNot Nothing Then
            DispatchService.Invoke(Sub() InsertStationIntoWindowCascade(station))
            If CurrentUser IsNot Nothing Then
                EnableQaeKeyBindings()
            End If
            Me.Title = GetWindowTitle()
        End If
    End Sub

    Sub ProcessStationClosing(closingStation As ActiveStationInfo)
        ' The key bindings are only disabled when no station other than the closing one remains
        ' in ActiveStations. When the list is empty, nothing else remains, so they are disabled.
        If Not ActiveStations.Any(Function(s) s.ActiveStationInfo IsNot closingStation) Then
            DisableQaeKeyBindings()
        End If
    End Sub


    ''' <summary>
    ''' Finds the view for the closed station by id and force-closes it on the dispatcher.
    ''' SingleOrDefault gives Nothing when no view matches, which the null-conditional call skips,
    ''' but it throws if two views share the id. The title is recomputed after the Invoke returns.
    ''' </summary>
    Public Sub ProcessStationClosed(stationId As Integer)
        DispatchService.Invoke(
            Sub()
                Dim visualWindow = ActiveStationViews _
                    .Where(Function(w) w.ActiveStationInfo.StationInfo.StationId = stationId) _
                    .SingleOrDefault()
                visualWindow?.ForceClose()
            End Sub)
        Me.Title = GetWindowTitle()
    End Sub

#Region "Station Tabs"



    Public ReadOnly Property ActiveStations As ObservableCollection(Of MainWindowActiveStation)
        Get
            Return _ActiveStations
        End Get
    End Property

    Public ReadOnly Property LoggedOutActiveStations As ObservableCollection(Of MainWindowActiveStation)
        Get
            Return _LoggedOutActiveStations
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no station tabs are open.
    ''' </summary>
    Public ReadOnly Property FirstActiveStation As MainWindowActiveStation
        Get
            Return ActiveStations.FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' True if there are station tabs currently open
    ''' </summary>
    ReadOnly Property HasActiveStation As Boolean
        Get
            Return ActiveStations.Count > 0
        End Get
    End Property

#End Region


#Region "Close Station"


    ''' <summary>
    ''' Command to close the specified station
    ''' (Single tabbed MainWindow only - simply calls ExecuteCloseCurrentStation)
    ''' (Multi-tabbed MainWindow - can specify any station to close)
    ''' </summary>
    Public ReadOnly Property CloseStationCommand As DelegateCommand(Of ActiveStationInfo)
        Get
            Return _CloseStationCommand
        End Get
    End Property

    ''' <summary>
    ''' The command is enabled for any non-Nothing station and does no further checks.
    ''' </summary>
    Private Function CanExecuteCloseStation(activeStation As ActiveStationInfo) As Boolean
        Return activeStation IsNot Nothing
    End Function

    Private Sub ExecuteCloseStation(activeStation As ActiveStationInfo)
        If activeStation IsNot Nothing Then
            ' No is the default button, and only a Yes answer continues to close the station. The
            ' station name is part of the prompt, so StationInfo must be set.
            If MessageBox.Show("Are you sure you want to close '" & activeStation.StationInfo.StationName & "'?" + vbCrLf + vbCrLf +
                               "(This will not stop the audio playing, but the log NOT will continue to play if it is running)",
                               GetApplicationTitle(),
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Question,
                               MessageBoxResult.No) _
                               <> MessageBoxResult.No Then

                My.Application.CloseStation(activeStation, Application.CloseStationReasonEnum.MainMenuCloseStation, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Menu path that always targets the first tab. The count check guarantees FirstOrDefault is
    ''' not Nothing here.
    ''' </summary>
    Private Sub CloseStationMenu_Click(sender As Object, e As RoutedEventArgs) Handles CloseStationMenu.Click
        If ActiveStations.Count <> 0 Then
            If MessageBox.Show("Are you sure you want to close this Station?" + vbCrLf + vbCrLf +
                               "(This will not stop the audio playing, but the log NOT will continue to play if it is running)",
                               GetApplicationTitle(),
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Question,
                               MessageBoxResult.No) _
                               <> MessageBoxResult.No Then

                My.Application.CloseStation(ActiveStations.FirstOrDefault().ActiveStationInfo, Application.CloseStationReasonEnum.MainMenuCloseStation, False)
            End If
        End If
    End Sub

#End Region

#End Region 'Opening/Closing Stations

#Region "ParentStationWindow"

#End Region 'ParentStationWindow

#Region "Tasking/Syncing"

    Private _CurrentUser As MyriadUser

    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Private Set(value As MyriadUser)
            ' Uses the same change test as MyriadDatabase. Raising CanExecuteChanged makes the
            ' password and licensing commands re-evaluate for the new user; CanChangePassword, for
            ' example, reads _CurrentUser.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
                ChangePasswordCommand.RaiseCanExecuteChanged()
                DisplayLicensingCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

#Region "Menu Events"

#Region "Preferences"


    Public ReadOnly Property DisplayPreferencesCommand As DelegateCommand
        Get
            Return _DisplayPreferencesCommand
        End Get
    End Property

    ''' <summary>
    ''' The modal dialog is owned by this window and edits the preferences of CurrentUser against
    ''' the application database.
    ''' </summary>
    Private Sub DisplayPreferences()
        Dim preferencesWindow As New CurrentUserPreferencesWindow(My.Application.MyriadDatabase, CurrentUser) With {.Owner = Me}
        preferencesWindow.ShowDialog()
    End Sub


    Public ReadOnly Property ChangePasswordCommand As DelegateCommand
        Get
            Return _ChangePasswordCommand
        End Get
    End Property

    ''' <summary>
    ''' Returns False with no user, for a system account, or when the login is not allowed to change
    ''' its password. Example: a logged-in non-system user with LoginCanChangePassword False gets
    ''' False.
    ''' </summary>
    Private Function CanChangePassword() As Boolean
        If _CurrentUser Is Nothing Then
            Return False
        ElseIf _CurrentUser.IsSystemAccount Then
            Return False
        ElseIf Not _CurrentUser.LoginCanChangePassword Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#End Region

#End Region 'Tasking/Syncing


#Region "My Station Browse"

#End Region

#Region " User Tracking/Support Methods "
#End Region 'User Tracking/Support Methods 

#Region "User Login/Logout"

    ''' <summary>
    ''' CurrentUser is set first because the layout steps, title, key bindings and command checks
    ''' below all read the new user.
    ''' </summary>
    Private Sub ProcessUserLogin(newUser As MyriadUser) Implements IMainWindowBasic.ProcessUserLogin
        CurrentUser = newUser
        If _CurrentUser IsNot Nothing Then
            With _CurrentUser.Preferences.Layout
                ' The window is always maximized on login. Only ShowLargeTabHeaders is taken from
                ' the layout preferences.
                WindowState = WindowState.Maximized
                ShowLargeTabHeaders = .ShowLargeTabHeaders
            End With
        End If
        LayoutManager.ProcessUserLogin(newUser)
        Me.Title = GetWindowTitle()

        ' The demo bar is hidden without a query when the user has turned it off or there is no
        ' database.
        If My.Settings.NeverShowDownloadBar OrElse My.Application.MyriadDatabase Is Nothing Then
            IsDemoPackBarVisible = False
        Else
            Try
                Using connection As SqlConnection = My.Application.MyriadDatabase.GetNewDbConnection(False)
                    Try
                        ' ExecuteScalar returns Nothing for an empty Media table, so the bar
                        ' shows. It also shows when the lowest MediaId is 0; any other first id
                        ' hides it.
                        Using command As New SqlCommand("SELECT Top 1 ([MediaId]) FROM [Media] ORDER BY [MediaId]", connection)
                            Dim firstMediaId As Object = command.ExecuteScalar()
                            If firstMediaId Is Nothing OrElse firstMediaId = 0 Then
                                IsDemoPackBarVisible = True
                            Else
                                IsDemoPackBarVisible = False
                            End If
                        End Using
                    Catch ex As Exception
                        ' A failed query hides the bar. A failure to open the connection is caught
                        ' by the outer block and leaves the bar in its previous state.
                        IsDemoPackBarVisible = False
                    End Try
                End Using
            Catch ex As Exception
            End Try
        End If

        ' These commands depend on the logged-in user, so their enabled state is re-queried after
        ' the user changes.
        PlayoutSettingsCommand.RaiseCanExecuteChanged()
        MediaEngineSettingsCommand.RaiseCanExecuteChanged()
        EditClockAssignmentsCommand.RaiseCanExecuteChanged()

        ' QAE bindings need both a user and at least one open station. ProcessStationOpened covers
        ' stations opened later.
        AddKeyBindings(Me)
        If ActiveStations.Count > 0 Then
            EnableQaeKeyBindings()
        End If

        ' Clears on the dispatcher the station snapshot that ProcessUserLoggedOut took.
        DispatchService.Invoke(
            Sub()
                LoggedOutActiveStations.Clear()
            End Sub)
    End Sub

    ''' <summary>
    ''' Hides the demo bar while the outgoing user is still CurrentUser. ProcessUserLoggedOut then
    ''' clears the user.
    ''' </summary>
    Public Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser)
        LayoutManager.ProcessUserLoggingOut(loggingOutUser)
        IsDemoPackBarVisible = False
    End Sub

    ''' <summary>
    ''' Reverses ProcessUserLogin: clears the user, recomputes the title, and removes both the
    ''' window's and the QAE key bindings.
    ''' </summary>
    Public Sub ProcessUserLoggedOut()
        LayoutManager.ProcessUserLoggedOut()
        CurrentUser = Nothing
        Me.Title = GetWindowTitle()
        RemoveKeyBindings(Me)
        DisableQaeKeyBindings()

        DispatchService.Invoke(
            Sub()
                LoggedOutActiveStations.Clear()
                If ActiveStations.Count > 0 Then
                    ' Copies the open stations into LoggedOutActiveStations on the dispatcher. The
                    ' copy holds those stations while no user is logged in, and the next login
                    ' clears it.
                    LoggedOutActiveStations.AddRange(ActiveStations)
                End If
            End Sub)
    End Sub

    Private Sub UserHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UserHistoryMenuItem.Click
        ' The returned task is not awaited, so the click handler returns at once.
        My.Application.DirectoryDatabase.ShowHistoryAsync(Me)
    End Sub

    ''' <summary>
    ''' Runs synchronously and blocks on a modal dialog. It edits copies of the group's permissions,
    ''' and the group changes only when the dialog returns True. A Nothing group or permissions set
    ''' returns False without showing anything.
    ''' </summary>
    Private Function EditSecurityGroupPermissionsAsync(sender As DirectorySettingsWindow, securityGroupVm As SecurityGroupViewModel) As Boolean
        If securityGroupVm?.GroupPermissions Is Nothing Then
            Return False
        End If

        Dim directoryPerms As New DirectoryPermissions()
        directoryPerms.SyncFromPermissions(securityGroupVm.GroupPermissions)
        Dim myriadPerms As New MyriadPermissions()
        myriadPerms.SyncMyriadPermissionsFromPermissions(securityGroupVm?.GroupPermissions)

        Dim permissionsWindow As New EditMyriadPermissionsWindow With {
            .DirectoryPermissions = directoryPerms,
            .MyriadPermissions = myriadPerms,
            .Owner = HelperWpf.FindParent(Of Window)(sender)}
        ' The dialog is owned by the settings window's parent Window and placed over the sender
        ' control.
        HelperWpf.CenterOverElement(permissionsWindow, sender)

        ' ShowDialog returns a nullable Boolean. Cancel or close gives False or Nothing, which
        ' skips the write-back and leaves the group unchanged.
        If permissionsWindow.ShowDialog() Then
            directoryPerms.SyncToPermissions(securityGroupVm.GroupPermissions)
            myriadPerms.SyncMyriadPermissionsToPermissions(securityGroupVm?.GroupPermissions)
            ' Marks the group as edited so the caller knows there are changes to save.
            securityGroupVm.IsEdited = True
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Old Drag and drop for opening stations on tabs (Delete when other working)"

#End Region


End Class

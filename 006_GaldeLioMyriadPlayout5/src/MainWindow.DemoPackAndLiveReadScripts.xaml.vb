' Adds to the main window the handlers for a scheduled-log hour report, tab selection while
' dragging, the demo-pack download bar, the live read scripts menu and viewer, and the logged-out
' dashboards. The report handler asks for a local date range, converts it to UTC and opens a
' report window whose items open through OpenReportItemHandlerAsync. The demo bar hides through
' IsDemoPackBarVisible, and its never-show command also saves a setting. Live read scripts are
' re-read each time their submenu opens, and each script opens in a single reusable
' SimpleHtmlWindow that keeps its last position.
#Region "Imports"

Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.Common5
Imports GaldeLio.LicensingCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.MyriadDatabaseBase
Imports GaldeLio.MyriadDatabaseCore5.LiveReadScript
Imports GaldeLio.MyriadDatabaseCore5.User
Imports GaldeLio.MyriadDatabaseCore5.User.PreferencesBase
Imports GaldeLio.MyriadDatabaseCore5.User.PreferencesBase.GroupsClass
Imports Prism.Commands

Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.ActiveTasks

#End Region ' Imports

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged
    Implements IDropTarget


#Region "Command Handlers"

#Region "Scheduled Log System Reports"

    ''' <summary>
    ''' Asks the user for a time range, then runs the Scheduled Log hour information report against
    ''' the first active station's log.
    ''' </summary>
    Private Sub ExecuteRunScheduledHourInfoReport()

        EnterMethod2(DebugMode.Normal)

        ' Setup default date/times for dialog
        Dim FromDateTime As DateTime = DateTime.Now.Date.AddHours(DateTime.Now.Hour)
        ' The range starts on the current hour and ends at the last second of that day, so at
        ' 14:37 it runs from 14:00 to 23:59:59 today.
        Dim ToDateTime As DateTime = FromDateTime.Date.Add(New TimeSpan(23, 59, 59))

        ' Select a date/time range for the report
        Dim Params = New SelectDateTimeWindow.SelectDateTimeWindowParams With {.TimeCanOnlySelectHours = True}
        ' The dialog only allows whole hours, and a False result means the user cancelled, so no
        ' report runs.
        If Not SelectDateTimeRangeWindow.Show(Me, FromDateTime, ToDateTime, "Run Scheduled Log Hour Information report", "Select date/time", Params) Then
            ExitMethod2(DebugMode.Normal, "User cancelled date selection")
            Return
        End If

        ' Mark times as local
        FromDateTime = DateTime.SpecifyKind(FromDateTime, DateTimeKind.Local)
        ' Marks the chosen values as local so the ToUniversalTime calls below convert them from
        ' the machine's time zone.
        ToDateTime = DateTime.SpecifyKind(ToDateTime, DateTimeKind.Local)

        Try
            ' If no station is active, the dereference throws, and the Catch below reports the
            ' error.
            Dim MyReportWindow As ReportWindow = Reports.ScheduledLog.RunScheduledHourInfoReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog, FromDateTime.ToUniversalTime, ToDateTime.ToUniversalTime, False)

            If MyReportWindow IsNot Nothing Then
                ' Items picked in the report window are opened by this window's
                ' OpenReportItemHandlerAsync.
                MyReportWindow.OpenReportItemDelegate = New ReportWindow.OpenReportItemFunction(AddressOf OpenReportItemHandlerAsync)
            End If

            ExitMethod2(DebugMode.Normal, "Success")
        Catch ex As Exception
            ReportError("displaying the Schedule Warnings Report", ex, False)
            ExitMethod2(DebugMode.Normal, "Failed")
        End Try


    End Sub

#End Region

#Region "Drag-Drop"

    ''' <summary>
    ''' While a drag passes over the window, finds the TabItem that contains the element under the
    ''' pointer and selects it, so the user can reach another tab's content without dropping first.
    ''' </summary>
    Public Sub DragOver(dropInfo As IDropInfo) Implements IDropTarget.DragOver
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
        ElseIf dropInfo.VisualTarget Is Nothing Then
            dropInfo.NotHandled = True
        Else
            ' Cover the user drop item over a tab item
            Dim TabItem As TabItem = Xceed.Wpf.Toolkit.Core.Utilities.VisualTreeHelperEx.FindAncestorByType(Of TabItem)(dropInfo.VisualTarget)
            If TabItem Is Nothing Then
                dropInfo.NotHandled = True
            ElseIf CurrentUser?.Preferences IsNot Nothing AndAlso Not CurrentUser.Preferences.Layout.SelectTabOnDragOver Then
                dropInfo.Effects = DragDropEffects.None
            Else
                TabItem.IsSelected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only marks drops with no data as not handled and takes no other action.
    ''' </summary>
    Public Sub Drop(dropInfo As IDropInfo) Implements IDropTarget.Drop
        If dropInfo Is Nothing OrElse dropInfo.Data Is Nothing Then
            dropInfo.NotHandled = True
        End If
    End Sub

#End Region

#End Region ' #Region "Command Handlers"

#Region "Check for Updates Command"

    Public ReadOnly Property CheckForUpdatesCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteCheckUpdatesCommandAsync)

#End Region

#Region "Tasked Threads"

    Public ReadOnly Property ActiveTasks As New ActiveTasks()

#End Region ' #Region "Tasked Threads"

#Region "IsDemoPackBarVisible"

    ''' <summary>
    ''' Raises PropertyChanged only when the value actually changes.
    ''' </summary>
    Public Property IsDemoPackBarVisible As Boolean
        Get
            Return _IsDemoPackBarVisible
        End Get
        Set
            If Not _IsDemoPackBarVisible.Equals(Value) Then
                _IsDemoPackBarVisible = Value
                NotifyPropertyChanged(NameOf(IsDemoPackBarVisible))
            End If
        End Set
    End Property

#End Region ' #Region "IsDemoPackBarVisible"

#Region "HideDemoPackBarCommand"

    Public ReadOnly Property HideDemoPackBarCommand As New Prism.Commands.DelegateCommand(AddressOf HideDemoPackBar) 'NotAProperty

    ''' <summary>
    ''' Hides the bar for this session only and saves nothing.
    ''' </summary>
    Private Sub HideDemoPackBar()
        IsDemoPackBarVisible = False
    End Sub

#End Region '#Region "HideDemoPackBarCommand"

#Region "NeverShowDemoBarCommand"

    Public ReadOnly Property NeverShowDemoBarCommand As New Prism.Commands.DelegateCommand(AddressOf NeverShowDemoBar) 'NotAProperty

    Private Sub NeverShowDemoBar()
        ' The message is shown before the bar is hidden and the setting saved.
        MessageBox.Show("If you change your mind, there is a Menu item on the File Menu to download demo pack.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

        ' Any error while saving settings is ignored, so the bar may already be hidden even if the
        ' setting was not saved.
        Try
            IsDemoPackBarVisible = False
            My.Settings.NeverShowDownloadBar = True
            My.Settings.Save()
        Catch ex As Exception
        End Try
    End Sub

#End Region '#Region "NeverShowDemoBarCommand

#Region "DownloadDemoPackCommand"

    Public ReadOnly Property DownloadDemoPackCommand As New Prism.Commands.DelegateCommand(AddressOf DownloadDemoPackAsync)

#End Region '#Region "DownloadDemoPackCommand"

#Region "LiveReadScripts"

    ''' <summary>
    ''' The getter creates an empty list on demand, so readers never get Nothing.
    ''' </summary>
    Public Property LiveReadScripts As List(Of LiveReadScriptInfo)
        Get
            If _LiveReadScripts Is Nothing Then _LiveReadScripts = New List(Of LiveReadScriptInfo)
            Return _LiveReadScripts
        End Get
        Set
            ' List.Equals compares references, so any new list, even with the same scripts,
            ' replaces the old one and raises a change.
            If _LiveReadScripts Is Nothing OrElse Not _LiveReadScripts.Equals(Value) Then
                _LiveReadScripts = Value
                NotifyPropertyChanged(NameOf(LiveReadScripts))
            End If
        End Set
    End Property

    Private Sub LiveReadScriptsMenu_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles LiveReadScriptsMenu.SubmenuOpened
        ' Scripts are re-read each time the submenu opens. With no database the value is Nothing,
        ' and the getter then returns a new empty list.
        LiveReadScripts = MyriadDatabase?.ReadLiveReadScripts
    End Sub

    Private Sub OpenLiveReadScriptsFolderMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles OpenLiveReadScriptsFolderMenuItem.Click
        If _MyriadDatabase IsNot Nothing Then
            ' Disposing the Process object only releases its handle, so the Explorer window stays
            ' open.
            Using MyOpenLiveReadScriptFolderProcess As New Process()
                MyOpenLiveReadScriptFolderProcess.StartInfo.FileName = "explorer.exe"
                ' Quotes the scripts path so a folder containing spaces reaches Explorer as one
                ' argument.
                MyOpenLiveReadScriptFolderProcess.StartInfo.Arguments = """" & _MyriadDatabase.FileLocations.Scripts & """"
                MyOpenLiveReadScriptFolderProcess.Start()
            End Using
        End If
    End Sub

#End Region ' #Region "LiveReadScripts

#Region "ShowLiveReadScriptCommand"

    Public ReadOnly Property ShowLiveReadScriptCommand As New Prism.Commands.DelegateCommand(Of MyriadDatabaseBase.LiveReadScriptInfo)(AddressOf ExecuteShowLiveReadScript) 'NotAProperty

    ''' <summary>
    ''' Shows a script in a SimpleHtmlWindow and does nothing when no script is passed.
    ''' </summary>
    Private Sub ExecuteShowLiveReadScript(ByVal arg As LiveReadScriptInfo)

        If arg IsNot Nothing Then

            Dim MyHtmlWindow As SimpleHtmlWindow

            Try
                ' An open SimpleHtmlWindow is reused: it is restored if minimised and loads the
                ' script file. Errors here are ignored, and a new window is created instead.
                Dim MainWindowWindow = Application.Current.Windows.Cast(Of Object).Where(Function(f) TypeOf f Is SimpleHtmlWindow).FirstOrDefault
                If MainWindowWindow IsNot Nothing Then
                    If MainWindowWindow.WindowState = WindowState.Minimized Then MainWindowWindow.WindowState = WindowState.Normal
                    MainWindowWindow.LoadFromFile(arg.Reference)
                    Return
                End If
            Catch ex As Exception
            End Try

            ' The window needs to be created here so that the position can be set before the Loaded()
            ' event of the SimpleHtmlWindow.
            MyHtmlWindow = New SimpleHtmlWindow

            ' A width above zero means a position has been recorded. Otherwise the new window is
            ' centred over this one.
            If My.Application.LiveScriptWindowLastPosition.Width > 0 Then
                MyHtmlWindow.Left = My.Application.LiveScriptWindowLastPosition.Left
                MyHtmlWindow.Top = My.Application.LiveScriptWindowLastPosition.Top
                MyHtmlWindow.Width = My.Application.LiveScriptWindowLastPosition.Width
                MyHtmlWindow.Height = My.Application.LiveScriptWindowLastPosition.Height
            Else
                HelperWpf.CenterOverElement(MyHtmlWindow, Me)
            End If

            MyHtmlWindow.Owner = Me
            MyHtmlWindow.Title = "Simple Page Viewer - " & arg.Header
            MyHtmlWindow.Show()

            ' When the viewer unloads, its bounds are stored so the next new viewer opens in the
            ' same place and at the same size.
            AddHandler MyHtmlWindow.Unloaded,
                Sub(sender As Object, e As RoutedEventArgs)
                    ' See CheckForApplicationWindowPositionChanges()
                    My.Application.LiveScriptWindowLastPosition = New Rect(MyHtmlWindow.Left, MyHtmlWindow.Top, MyHtmlWindow.ActualWidth, MyHtmlWindow.ActualHeight)
                End Sub

            ' The script text is loaded after Show. FileTitle is the file name without extension,
            ' so "Promo.htm" gives "Promo".
            MyHtmlWindow.SetText(MyriadDatabase.ReadLiveReadScript(arg.Reference))
            MyHtmlWindow.FileTitle = Path.GetFileNameWithoutExtension(arg.Reference)

        End If

    End Sub

#End Region ' #Region "ShowLiveReadScriptCommand"

#Region "LoggedOut Views"

    ''' <summary>
    ''' When the view's DataContext is an ActiveStationInfo, gives the logged-out dashboard that
    ''' station's database, station id and Qae. Any other DataContext leaves the view unchanged.
    ''' </summary>
    Private Sub LoggedOutDashboard_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim MyDashboardView = DirectCast(sender, DashboardView)
        Dim MyStationInfo As ActiveStationInfo = TryCast(MyDashboardView.DataContext, ActiveStationInfo)
        If MyStationInfo IsNot Nothing Then
            MyDashboardView.MyriadDatabase = MyStationInfo.MyriadDatabase
            MyDashboardView.StationId = MyStationInfo.StationInfo.StationId
            MyDashboardView.Qae = MyStationInfo.Qae
        End If
        MyDashboardView = Nothing
    End Sub

    ''' <summary>
    ''' Clears what OnLoaded set, so an unloaded dashboard keeps no station database or Qae.
    ''' </summary>
    Private Sub LoggedOutDashboard_OnUnloaded(sender As Object, e As RoutedEventArgs)
        Dim MyDashboardView = DirectCast(sender, DashboardView)
        MyDashboardView.MyriadDatabase = Nothing
        MyDashboardView.StationId = -1
        MyDashboardView.Qae = Nothing
    End Sub


#End Region ' #Region "LoggedOut Views"

End Class

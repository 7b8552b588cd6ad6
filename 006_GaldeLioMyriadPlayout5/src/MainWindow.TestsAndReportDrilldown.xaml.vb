' Supplies the main window's manual stress tests, the handler that opens log entries chosen in a
' report, the manual update check and the demo media pack download. Each test toggle runs an
' awaited loop on the UI thread and repeats its action until its running flag is cleared, then
' reports how many cycles finished. Report drilldown finds the first log view tile and moves it to
' the selected entry or time. The demo pack download shows a docked progress bar, records duration
' and success metrics, and announces the imported items through the event notifier.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports GaldeLio.Common5
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.EventsAlarms
Imports GaldeLio.MyriadDatabaseCore5.FolderTemplates
Imports GaldeLio.MyriadDatabaseCore5.P2
Imports GaldeLio.MyriadDatabaseCore5.Reports
Imports GaldeLio.MyriadPlayoutCore5
Partial Class MainWindow
    Inherits Window

#Region "Test Code"

    ''' <summary>
    ''' Repetitive Testing of Changing Layouts
    ''' </summary>
    Private Async Sub TestChangeLayoutButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestChangeLayoutButton.Checked
        _ChangeLayoutTestRunning = True

        TestChangeLayoutButton.IsChecked = _ChangeLayoutTestRunning

        Dim LoopCount = 0

        ' The flag is read only once per cycle, after both delays, so a stop request takes effect
        ' up to four seconds later and the count covers only complete cycles.
        While _ChangeLayoutTestRunning
            ' Alternates between the last two local layouts. With five layouts, this selects index
            ' 3 and then index 4.
            LayoutManager.SelectLayoutByIndex(LayoutManager.AllLocalLayoutInfos.Count - 2)
            Await Task.Delay(2000)

            LayoutManager.SelectLayoutByIndex(LayoutManager.AllLocalLayoutInfos.Count - 1)
            Await Task.Delay(2000)

            LoopCount += 1
        End While

        MessageBox.Show($"Carried out {LoopCount} Layout switch cycles", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Repetitive Testing of Smart Info Engine
    ''' </summary>
    Private Async Sub TestSmartInfoButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestSmartInfoButton.Checked

        Dim CurrentMediaGrid As MediaGridView = My.Application.GetFirstViewTileOfType(Of MediaGridView)()
        ' Returns before setting the flag when no media grid tile exists, so no loop runs and no
        ' summary is shown.
        If CurrentMediaGrid Is Nothing Then Exit Sub

        Dim LoopCount = 0

        _SmartInfoTestRunning = True

        TestSmartInfoButton.IsChecked = _SmartInfoTestRunning

        ' Each cycle moves the grid's selection down one item and then waits three seconds.
        While _SmartInfoTestRunning
            CurrentMediaGrid.ScrollItemDownCommand.Execute()
            Await Task.Delay(3000)
            LoopCount += 1
        End While

        CurrentMediaGrid = Nothing

        MessageBox.Show($"Carried out {LoopCount} Item selections cycles", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Tests for memory leaks possibly associated with parts of the Ribbon
    ''' </summary>
    Private Async Sub TestRibbonLeakButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestRibbonLeakButton.Checked

        Dim LoopCount = 0

        _RibbonLeakTestRunning = True

        TestRibbonLeakButton.IsChecked = _RibbonLeakTestRunning

        While _RibbonLeakTestRunning

            ' A new grid is built every cycle so that each pass creates and discards a full
            ' control instance.
            Dim TestMediaGridView As New GaldeLio.MyriadPlayoutCore5.MediaGridView

            TestMediaGridView.Visibility = Windows.Visibility.Visible
            ' The grid covers columns 0–4 and rows 0–9 at z-index 99, so it sits above the
            ' window's normal content for one second before it is removed.
            MainGrid.Children.Add(TestMediaGridView)
            Grid.SetColumn(TestMediaGridView, 0)
            Grid.SetColumnSpan(TestMediaGridView, 5)
            Grid.SetRow(TestMediaGridView, 0)
            Grid.SetRowSpan(TestMediaGridView, 10)
            Panel.SetZIndex(TestMediaGridView, 99)

            Await Task.Delay(1000)

            MainGrid.Children.Remove(TestMediaGridView)
            TestMediaGridView = Nothing

            Await Task.Delay(1000)

            LoopCount += 1
        End While

        MessageBox.Show($"Carried out {LoopCount} Ribbon cycles", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#End Region

#Region "Report Drilldown handling"


    Private Async Sub OpenReportItemHandlerAsync(sender As ReportWindow, e As ReportWindow.OpenResultItemEventArgs)

        ' The null-conditional chain makes the type test false when the event args, the item or
        ' its reference is Nothing, so such items fall through and nothing happens.
        If TypeOf e?.Item?.Reference Is LogItemSequence Then
            Dim ThisLogItemSequence = CType(e.Item.Reference, LogItemSequence)

            Dim CurrentLogView As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
            If CurrentLogView Is Nothing Then Exit Sub

            ' The sequence is passed with 0 as the second argument to LogView.JumpToAsync.
            Await CurrentLogView.JumpToAsync(ThisLogItemSequence, 0)

            Exit Sub
        End If

        ' A Date reference makes the log view jump to that point in time. Reference types other
        ' than LogItemSequence and Date are ignored.
        If TypeOf e?.Item?.Reference Is Date Then
            Dim CurrentLogView As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
            If CurrentLogView Is Nothing Then Exit Sub
            Await CurrentLogView.JumpToAsync(DirectCast(e.Item.Reference, Date))

            Exit Sub
        End If
    End Sub


#End Region

#Region "Updates and Demo Pack"

    Private Async Sub ExecuteCheckUpdatesCommandAsync()
        ' The message appears only when the check returns False. When it returns True, nothing is
        ' shown here.
        If Not Await My.Application.AppMetrics.CheckForUpdatesOnHockeyAppAsync(Metrics.CheckingReasonEnum.Manual) Then
            MessageBox.Show("There are no newer Preview/Beta updates available.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Async Sub DownloadDemoPackAsync()
        ' No is the default button, so pressing Enter cancels the download.
        If MessageBox.Show("Are you sure you want to download and install the Demonstration Media Pack from the internet?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub

        ' The progress bar is created before the download starts and passed to it, so the download
        ' can report percentage progress into it.
        Dim DemoPackProgress = My.Application.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.Percentage)
        DemoPackProgress.MultiLineCaption = "Downloading and installing demo pack"
        My.Application.DisplayDockedProgressBar(Me, DemoPackProgress)

        ' The timing covers both the download and the import. The duration is recorded in
        ' milliseconds even when no results come back.
        Dim DownloadTimer = Stopwatch.StartNew()
        Dim ImportResults = Await DesktopAppShared.DownloadMediaPackAsync(0, "http://media-packs.example/mp5dp1", DemoPackProgress)
        DownloadTimer.Stop()
        My.Application.AppMetrics.TrackMetric("DownloadDemoPackDuration", DownloadTimer.ElapsedMilliseconds, Nothing)

        If ImportResults IsNot Nothing Then
            ' Only successful imports are counted. For example, 12 results with 10 successes
            ' record successCount as 10.
            Dim SuccessCount = ImportResults.Where(Function(f) f.Success).Count()
            Dim EventMetrics As New Dictionary(Of String, Double)
            EventMetrics("successCount") = SuccessCount
            My.Application.AppMetrics.TrackEvent("DownloadDemoPack", Nothing, EventMetrics)

            ' All results, failed ones included, are broadcast as a locally sourced bulk-import
            ' notification.
            Dim ImportNotification As New EventNotificationStructure(EventNotificationStructure.SourceEnum.Local, New BulkItemsImportedNotificationMessage(ImportResults))
            My.Application.EventNotifier.SendNotification(ImportNotification)
        End If

        ' The bar is released whether or not results were returned.
        My.Application.ReleaseDockedProgressBar(Me, DemoPackProgress)
    End Sub

#End Region

End Class

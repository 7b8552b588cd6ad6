' Decides whether the main window may close by running checks in a fixed order: a login
' requirement while the log runs, then Auto Schedule, then current tasks, then a general
' confirmation, then playing players and active recorders. Each refusal sets e.Cancel and exits.
' Cancellations after a confirmation prompt are tracked with the properties and measures gathered
' up to that point. Once every check passes, the exit flag is set, logout is awaited, and the
' Closed handler tears down view tiles and shuts down the application. Two test handlers repeat
' segue-editor cycles and login/logout cycles.
Imports System.ComponentModel
Imports System.Windows
Imports DevComponents.WpfRibbon
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Itenso.Windows.Controls.ListViewLayout
Imports GaldeLio.MyriadDatabaseCore5

Partial Class MainWindow
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged
    Implements GongSolutions.Wpf.DragDrop.IDropTarget
    Implements IMainWindow

    Private Async Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Once a close has been confirmed, the flag is already set, so a later Closing event
        ' returns without cancelling and the window closes without prompting again.
        If My.Application.ExitInProgress Then Exit Sub
        Dim ConfirmationMetricProperties = New Dictionary(Of String, String)
        Dim ConfirmationMetricMeasures = New Dictionary(Of String, Double)

        If _CurrentUser Is Nothing Then
            ' Only the first active station's Qae is checked, and only when no user is logged in.
            If ActiveStations.FirstOrDefault?.ActiveStationInfo?.Qae IsNot Nothing AndAlso _
               My.Application.PlayoutSettings.Directory.OnlyLoggedInUsersCanQuit AndAlso _
               ActiveStations.First.ActiveStationInfo.Qae.QaeState.IsRunning Then
                MessageBox.Show("You must Login to Myriad Playout before you can quit if the Log is running!", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                e.Cancel = True
                Exit Sub
            End If
        End If

        If ActiveStations.Count > 0 Then
            'First check that we aren't doing anything
            For Each station In ActiveStations
                ' Any one station whose Auto Schedule is not Off blocks the close.
                If station.ActiveStationInfo.AutoScheduleStatus <> ActiveStationInfo.AutoScheduleStatusEnum.Off Then
                    MessageBox.Show("You must wait until Auto Schedule has finished", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    e.Cancel = True
                    Exit Sub
                End If
            Next
        End If

        If ActiveTasks.CurrentActions.Any Then
            MessageBox.Show("You must wait until all of the 'Current Tasks' have finished", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            e.Cancel = True
            Exit Sub
        End If

        ' No is the default button, so pressing Enter keeps the window open.
        If MessageBox.Show("Are you sure you want to close Myriad?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            _WindowWatcher.TrackEvent("windowClosingCancelled", ConfirmationMetricProperties, ConfirmationMetricMeasures)
            e.Cancel = True
            Exit Sub
        End If

        If My.Application.MediaEngine IsNot Nothing Then
            With My.Application.MediaEngine
                ' Running players are the total minus those reported available, so 8 players with
                ' 6 available gives a RunningCount of 2.
                Dim RunningCount = .MediaPlayers.NumberPlayers - .MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Playing)
                ' The measure is recorded even when it is zero, so every later TrackEvent carries
                ' it.
                ConfirmationMetricMeasures.Add("runningMediaItemsCount", RunningCount)
                If RunningCount > 0 Then
                    ConfirmationMetricProperties.Add("warningReasonPlaying", "atLeastOneRunningItem")
                    If MessageBox.Show("You have at least one media item in a player" & vbCrLf & vbCrLf & "Are you ABSOLUTELY sure you want to close Myriad?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                        _WindowWatcher.TrackEvent("windowClosingCancelled", ConfirmationMetricProperties, ConfirmationMetricMeasures)
                        e.Cancel = True
                        Exit Sub
                    End If
                End If

                ' Every recorder whose status is not Idle counts as active, so a paused recorder
                ' counts too. ToList fixes the set before the loop below.
                Dim ActiveRecorders = .MediaRecorders.Devices.Where(Function(r) r.Value.GetStatus <> MediaDeviceBase.StatusEnum.Idle).ToList
                Dim ActiveRecordersCount = ActiveRecorders.Count
                ConfirmationMetricMeasures.Add("recordingMediaItemsCount", ActiveRecorders.Count)
                If ActiveRecordersCount > 0 Then
                    ConfirmationMetricProperties.Add("warningReasonRecording", "atLeastOneRecordingItem")
                    If MessageBox.Show("You are currently recording!" & vbCrLf & vbCrLf & "Are you ABSOLUTELY sure you want to close Myriad?", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                        _WindowWatcher.TrackEvent("windowClosingCancelled", ConfirmationMetricProperties, ConfirmationMetricMeasures)
                        e.Cancel = True
                        Exit Sub
                    End If
                    'Stop any recording
                    For Each Recorder In ActiveRecorders
                        ' Only audio recorders are stopped here; other active recorder types are
                        ' left as they are.
                        If TypeOf Recorder.Value Is MediaRecorderAudio Then
                            With DirectCast(Recorder.Value, MediaRecorderAudio)
                                ' A live recording is paused before the save prompt appears. Yes
                                ' is the default answer, so the recording is kept unless the user
                                ' chooses No.
                                If .Status = MediaDeviceBase.StatusEnum.Recording Then .PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto)
                                If MessageBox.Show($"Do you want to save your new recording ({TrimmedTime(.RecordedTimeActual, TrimTimeParts.LMinsSecs)}) ", GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                                    .AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto)
                                Else
                                    .CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto)
                                End If
                            End With
                        End If
                    Next
                End If
            End With
        End If

        ' Every cancel path above runs before the first Await. After the Await, the Closing event
        ' has already returned and e.Cancel would no longer matter. Setting this flag also makes
        ' re-entrant Closing calls return at the top.
        My.Application.ExitInProgress = True
        Await My.Application.LogoutAsync(Application.LogoutReasonEnum.Shutdown, False)
        ' The tracked event is sent only after logout has completed.
        _WindowWatcher.TrackEvent("windowClosing", ConfirmationMetricProperties, ConfirmationMetricMeasures)
        Exit Sub
    End Sub

    Private Async Sub Me_Closed(sender As System.Object, e As System.EventArgs) Handles Me.Closed
        If LayoutManager.ActiveLayout?.AllTiles IsNot Nothing Then  'If there isn't a valid layout, the view tiles don't get torn down...
            ' ToList copies the tiles before the teardown loop runs, so teardown works from a
            ' fixed set.
            LayoutManager.ActiveLayout.AllTiles.ToList.ForEach(Sub(v)
                                                                   If v.View IsNot Nothing Then My.Application.TeardownViewTile(v.View)
                                                               End Sub)
        End If
        ' Application shutdown is awaited fully before the WPF application is told to shut down.
        Await My.Application.ShutdownApplicationAsync
        Application.Current.Shutdown()
    End Sub


    Private Async Sub TestSegEditMenu_Click(sender As Object, e As RoutedEventArgs) Handles TestSegEditButton.Click
        Dim lv As LogView = My.Application.GetFirstViewTileOfType(Of LogView)
        If lv Is Nothing Then Exit Sub

        ' Each of the 100 passes opens the segue editor for the highlighted log item. For each
        ' open SegueEditorWindow, it waits 1.5 s, starts playback, waits 1 s and then closes that
        ' editor.
        For c = 1 To 100
            lv.SegEditCommand.Execute(lv.VisibleLogViewItems.HighlitItem)
            For Each Wind In My.Application.Windows
                If TypeOf Wind Is SegueEditorWindow Then
                    Dim Segue = CType(Wind, SegueEditorWindow)
                    Await Task.Delay(1500)
                    Segue.SegEditView.SegueEditor.StartPlayback()
                    Await Task.Delay(1000)
                    Segue.Close()
                    Segue = Nothing
                End If
            Next
        Next
    End Sub

    Private Async Sub TestLoginOutButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestLoginOutButton.Checked
        ' The null-conditional yields Nothing when no user is logged in, and the test then exits
        ' without starting.
        Dim CurrentUserName = (DirectCast(CurrentUser, Contact))?.LoginName
        If String.IsNullOrWhiteSpace(CurrentUserName) Then Exit Sub

        ' The loop runs until _LoginOutTestRunning becomes False. Each pass logs out (if a user is
        ' present), waits 1 s, prompts for login with the saved name, then waits 5 s.
        _LoginOutTestRunning = True
        TestLoginOutButton.IsChecked = _LoginOutTestRunning
        Dim cycleCount As Integer = 0

        While _LoginOutTestRunning
            ' Logout is skipped when a previous login prompt left no user logged in.
            If CurrentUser IsNot Nothing Then Await My.Application.LogoutAsync(Application.LogoutReasonEnum.MainMenuLogout, False)
            Await Task.Delay(1000)
            Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainWindowButtonClick, CurrentUserName, False)
            Await Task.Delay(5000)
            cycleCount += 1
        End While
        ' The total of completed cycles is reported only after the loop stops.
        MessageBox.Show(String.Format("Carried out {0} Login/out cycles", cycleCount), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub


End Class

' Restarts a station in automatic mode and tears the whole application down on exit.
' DoAutoRestartAsync picks a log position to resume from, switches the station's queue to auto
' mode, and records the outcome as a directory event. ShutdownApplicationAsync runs once, guarded
' by _IsShutdown. It stops timers, services and licensing, closes stations and windows, then
' releases media, hardware and databases in a fixed order. Application_Exit only blocks on that
' shutdown when it hasn't already run.
#Region " Imports "

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Directory5
Imports GaldeLio.Directory5.EventItem
Imports GaldeLio.Licensing5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore5.EditListReason
Imports GaldeLio.MyriadDatabaseCore5.IQae
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.DeviceBase.DeviceEventArgs
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngine
Imports GaldeLio.MyriadMediaEngineCore5.MediaListPlayer
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayer
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayer.MediaPlayerSpectrum
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerContainerBase
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState
Imports GaldeLio.MyriadPlayoutCore5.MediaListManager
Imports GaldeLio.MyriadPlayoutCore5.MultiStation
Imports GaldeLio.MyriadPlayoutCore5.PlaylistInstructions
Imports GaldeLio.MyriadPlayoutCore5.QnxtAudioEngine
Imports GaldeLio.PIEHid32Net
Imports GaldeLio.Publishing5
Imports GaldeLio.SmoothStream5
Imports Microsoft.VisualBasic.FileIO
Imports ceDBReplication.Enums

#End Region

Partial Public Class Application
    Inherits System.Windows.Application

#Region " Methods "

#Region " Autorestart "

    ''' <summary>
    ''' Returns False for a null station or a failed mode change, and True once auto mode is
    ''' entered.
    ''' </summary>
    Private Async Function DoAutoRestartAsync(ByVal station As ActiveStationInfo) As Task(Of Boolean)

        If station Is Nothing Then Return False

        ' Order By runs before Where, so among paused players with a non-zero log reference, the
        ' one with the most time left before its extro is chosen. Nothing is chosen if no player
        ' qualifies.
        Dim autoStartMediaEngine As MediaPlayerBase = (From p In _MediaEngine.MediaPlayers.Players.Values
                                                       Order By p.State.RemainingTimeToExtro Descending
                                                       Where p.State.Status = MediaPlayerState.StatusEnum.Paused And p.LogReference <> 0
                                                       Select p).FirstOrDefault

        Dim continueFlag As Boolean = False
        ' Fallback restart point: the sequence base for the current UTC time, with index 0.
        Dim restartPoint As LogItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow), 0)
        Dim activeStation = station

        If autoStartMediaEngine IsNot Nothing Then
            'there is a track we can return to so if it exists get the restart point from there.
            Dim restartPointCheck = activeStation.MyriadLog.ReadItemSequence(autoStartMediaEngine.LogReference)

            ' Only a positive sequence base counts as a usable position. Otherwise continueFlag
            ' stays False and the time-based search below runs.
            If restartPointCheck.SequenceBase > 0 Then
                restartPoint = restartPointCheck
                continueFlag = True
            End If
        End If

        If continueFlag = False Then
            Dim firstFutureItemAfterNow As LogItemSequence = activeStation.MyriadLog.ReadFirstItemSequenceAfterTime(DateTime.UtcNow)

            ' A positive Reference means the log has an item after now.
            If firstFutureItemAfterNow.Reference > 0 Then

                ' The future item replaces the fallback only if the current hour has a start item.
                ' With no hour start, the restart stays at the current time.
                If firstFutureItemAfterNow.SequenceBase > restartPoint.SequenceBase Then

                    If activeStation.MyriadLog.ReadHourStartItem(restartPoint.SequenceBase, CmdLineSilent) IsNot Nothing Then
                        ' so firstFutureItemAfterNow is actually ahead of the beginning of our current hour so we can use this as our restart point.
                        restartPoint = firstFutureItemAfterNow
                    End If

                Else
                    'not ahead of the start of the current hour so use this as our restart point as well.
                    restartPoint = firstFutureItemAfterNow
                End If

            Else

                ' With no future items, jump to the next hour's sequence base, but only when the
                ' current hour has a start item.
                If activeStation.MyriadLog.ReadHourStartItem(restartPoint.SequenceBase, CmdLineSilent) IsNot Nothing Then
                    'there's no future events so get the next top of hour.
                    restartPoint = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(DateTime.UtcNow.AddHours(1)), 0)
                End If

            End If

        End If


        ' User-reason switch to auto mode, starting at restartPoint, without forcing on-air
        ' control.
        Dim changeModeParams = New ChangeModeParams With {.StartSequence = restartPoint, .NewMode = QaeModeEnum.Auto, .Reason = ChangeModeReasonEnum.User,
                                                         .PromptStartAfterCurrent = False, .ForceTakeOnAirControl = False, .SilentMode = CmdLineSilent}

        If Await activeStation.Qae.ChangeModeAsync(changeModeParams) = False Then

            AddEventToDirectoryAsync(New EventItem(EventItem.EventTypeEnum.Operator, EventItem.EventSubTypeEnum.StationStartStop, "Failed to start", EventItem.DirectoryEventStatusEnum.Information))

            Return False

        End If

        ' Go is pressed only when no paused track was found. Resuming a paused player leaves
        ' playback to that player.
        If continueFlag = False Then

            activeStation.Qae.GoPressed(QaeGoReasonEnum.User)

            ' In remote mode, a running fallback list is stopped and cleared once normal playback
            ' has been started.
            If _MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.Remote Then
                If _MediaEngine.RemoteMediaEngineClient IsNot Nothing Then
                    If _MediaEngine.RemoteMediaEngineClient.FallbackMediaListIsRunning Then

                        _MediaEngine.RemoteMediaEngineClient.StopAndClearFallbackList()

                    End If
                End If
            End If

        End If

        ' Success is recorded with an empty message and OK status, in contrast to the "Failed to
        ' start" entry above.
        AddEventToDirectoryAsync(New EventItem(EventItem.EventTypeEnum.Operator, EventItem.EventSubTypeEnum.StationStartStop, "", EventItem.DirectoryEventStatusEnum.OK))

        Return True

    End Function

#End Region

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit

        ___BRDebug.EnterMethod($"Exit Code: {e.ApplicationExitCode}")

        ' If the shutdown hasn't run yet, start it and pump a nested dispatcher frame until it
        ' finishes. This lets continuations that need the UI thread keep running while Exit waits.
        ' The ContinueWith on the default scheduler ends the frame from a pool thread.
        If _IsShutdown = False Then
            Dim shutdownTask As Task = ShutdownApplicationAsync()
            Dim shutdownFrame As New DispatcherFrame()
            shutdownTask.ContinueWith(Sub(t) shutdownFrame.Continue = False, TaskScheduler.Default)
            System.Windows.Threading.Dispatcher.PushFrame(shutdownFrame)
        End If

        ___BRDebug.ExitMethod()

    End Sub

    Friend Async Function PromptOpenStationAsync(ByVal reason As LoginReasonEnum, ByVal silentMode As Boolean) As Task(Of Boolean)

        ' Forwards to the overload with -1 as its middle argument.
        Dim result As Boolean = Await PromptOpenStationAsync(reason, -1, silentMode)

        Return result

    End Function

    Friend Async Function ShutdownApplicationAsync() As Task

        ___BRDebug.EnterMethod()

        ' Setting the flag before the first Await makes a second call, such as the one from
        ' Application_Exit, return at once.
        If _IsShutdown Then
            ___BRDebug.ExitMethod("Already shutdown")
            Exit Function
        End If

        _IsShutdown = True

        ' Stopping the timer first keeps ticks from running during teardown.
        If _AppTimer IsNot Nothing Then
            _AppTimer.Stop()
        End If

        If SharedPlayoutServiceHost IsNot Nothing Then
            SharedPlayoutServiceHost.ShutdownListeners()
            SharedPlayoutServiceHost = Nothing
        End If

        If _LicenseManager IsNot Nothing Then
            Await _LicenseManager.ShutdownLicensingAsync()
            Await Task.Delay(100)
        End If

        My.Settings.Save()

        Call DesktopAppShared.TerminateSmoothEditors()

        If DirectoryDatabase IsNot Nothing Then

            ' Logs the application close before the user is logged out, while CurrentUser is still
            ' set.
            DirectoryDatabase.LogApplicationClosedAsync(My.Application.Info)

            If DirectoryDatabase.CurrentUser IsNot Nothing Then
                Await LogoutAsync(LogoutReasonEnum.Shutdown, False)
            End If

        End If

        ' The loop runs over a snapshot, so changes CloseStation makes to ActiveStations can't
        ' disturb the enumeration.
        Dim activeStationList As List(Of ActiveStationInfo) = ActiveStations.Values.ToList

        For Each activeStationItem In activeStationList

            If activeStationItem IsNot Nothing Then
                CloseStation(activeStationItem, CloseStationReasonEnum.Shutdown, True)
            End If

        Next

        ' Windows are closed from last to first, so the loop stays valid even if closing one
        ' changes AllMainWindows.
        For i As Integer = (AllMainWindows.Count - 1) To 0 Step -1
            AllMainWindows(i).Close()
        Next

        If PadMediaListPlayer IsNot Nothing Then

            With PadMediaListPlayer

                If .IsListRunning Then
                    .StopList(CloseItemLevelEnum.All, PlayerEventArgs.ActionSourceEnum.Unknown)
                End If

            End With

            PadMediaListPlayer = Nothing

        End If

        ' The mixer connection is stopped before the media engine is terminated.
        If MixerInterface IsNot Nothing Then
            MixerInterface.StopConnection()
            MixerInterface = Nothing
        End If

        Call TerminateMediaEngine(MediaEngine)

        MediaEngine = Nothing

        If DirectoryDatabase IsNot Nothing Then
            ' The close runs on its own thread and the caller joins it. Any exception is discarded
            ' so the remaining steps still run.
            Dim oThreadDir As New Thread(Async Sub()
                                             Try
                                                 Await DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent)
                                             Catch ex As Exception
                                             End Try
                                         End Sub)
            oThreadDir.Start()
            oThreadDir.Join()
        End If

        ' The last database and station are kept for the next start, in the profile's file as the
        ' settings window may have saved it meanwhile.
        Dim keptSettings As New PlayoutSettings
        ' Only LastDatabase and LastStationId are copied into the freshly loaded profile, so other
        ' values stay as stored. Nothing is written if PlayoutSettings is Nothing or the profile
        ' fails to load.
        If PlayoutSettings IsNot Nothing AndAlso keptSettings.LoadProfile(PlayoutSettings.ProfileName, True) Then
            keptSettings.LastDatabase = PlayoutSettings.LastDatabase
            keptSettings.LastStationId = PlayoutSettings.LastStationId
            keptSettings.SaveProfile()
        End If
        PlayoutSettings = Nothing
        CommandProcessor = Nothing

        If _XKeysHandler IsNot Nothing Then
            ' The handler is removed from HardwareManager and cleared only while it is running.
            ' HardwareManager may already be Nothing here, hence the null-conditional call.
            If _XKeysHandler.IsRunning Then
                _XKeysHandler.Shutdown()
                HardwareManager?.RemoveOtherDevice(_XKeysHandler)
                _XKeysHandler = Nothing
            End If
        End If

        ' All remaining hardware connections are dropped after the X-Keys device is removed.
        If HardwareManager IsNot Nothing Then
            HardwareManager.RemoveAllConnections()
            HardwareManager = Nothing
        End If

        If EventNotifier IsNot Nothing Then
            EventNotifier.Shutdown()
        End If

        If MyriadDatabase IsNot Nothing Then
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

        ' The window references are cleared only after every window was closed above.
        AllMainWindows.Clear()
        MainPlayoutWindow = Nothing
        MainWindow = Nothing

        ' The library is terminated last, after every component that could still use it has been
        ' released.
        Call Smx5.Smx.TerminateLibrary()

        ___BRDebug.ExitMethod()

    End Function

#End Region

End Class

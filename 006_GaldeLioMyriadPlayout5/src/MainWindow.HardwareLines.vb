' Turns a hardware line event (a line switching on, or off) into playout actions.
' ProcessHwLineAssignmentEventAsync takes the line's assignment, its on/off state and a source
' reference, then branches on the assignment type. The branches select a layout, control the
' player holding a given media item, control a numbered player, drive the first audio recorder,
' run command text, or complete active multiple-item loops. A media item with no player holding it
' can still be quick-played or quick-cued from the database, and command execution is awaited.
#Region " Imports "

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Imports GaldeLio.Common5
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.Common.PublicEnumerations
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.HardwareServiceCore5.HardwareClientBase.Button
Imports GaldeLio.HardwareServiceCore5.SPI
Imports GaldeLio.HardwareServiceCore5.VME
Imports GaldeLio.LicensingCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Covenant
Imports GaldeLio.MyriadPlayoutCore5.Datasets
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.MeApiCore
Imports GaldeLio.MyriadPlayoutCore5.PlaylistTemplates
Imports GaldeLio.MyriadPlayoutCore5.SingleScreen
Imports GaldeLio.MyriadPlayoutCore5.WindowCore
Imports GaldeLio.Smx5

#End Region

Partial Friend Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDropTarget, IMainWindow

#Region " Methods "

#Region " Hardware "

    ''' <summary>
    ''' Async Sub, so callers cannot await it or catch its exceptions; everything after an Await
    ''' runs after the caller has already moved on. isOn is passed through to the branches that
    ''' care: it sets PreviewMode and decides between CommandText and ClearedCommandText.
    ''' </summary>
    Private Async Sub ProcessHwLineAssignmentEventAsync(assignment As LineAssignmentBase, isOn As Boolean, sourceReference As String)

        ' Select Case True with a single Case works as an If: when neither condition holds, the
        ' event is ignored entirely.
        Select Case True

            ' A line switching off is acted on only when the assignment has a clear action; the
            ' branches below then run with isOn False.
            Case isOn OrElse assignment.HasClearAction

                Select Case assignment.AssignmentType

                    Case HardwareManagerBase.LineAssignmentTypeEnum.LayoutButton
                        Dim layoutAssignment As LayoutControl = DirectCast(assignment, LayoutControl)
                        ' LayoutIndex counts from 1 while SelectLayoutByIndex counts from 0, so a
                        ' LayoutIndex of 3 selects layout 2.
                        Me.LayoutManager.SelectLayoutByIndex(layoutAssignment.LayoutIndex - 1)

                    Case HardwareManagerBase.LineAssignmentTypeEnum.MediaItem
                        Dim mediaControl As MediaItemControl = DirectCast(assignment, MediaItemControl)
                        ' An invalid media control does nothing at all, not even the database
                        ' fallback.
                        If Not mediaControl.IsValid Then Exit Select

                        ' Finds the player that currently holds this media id; Nothing means the
                        ' item is not loaded anywhere and the fallback below applies.
                        Dim mediaPlayer As MediaPlayerBase = My.Application.MediaEngine.MediaPlayers.GetPlayerByMediaId(mediaControl.MediaId)
                        If mediaPlayer IsNot Nothing Then

                            With mediaPlayer
                                Select Case mediaControl.Action
                                    Case MediaItemControl.ActionEnum.RemoveFromDisplay : .Close()
                                    Case MediaItemControl.ActionEnum.ReCue : .ReCue()
                                    Case MediaItemControl.ActionEnum.PauseResume : .Pause()
                                    Case MediaItemControl.ActionEnum.PlayStop : .Play()
                                    Case MediaItemControl.ActionEnum.PlayPause : .PlayPause()
                                    ' Seeks relative to the actual played time, e.g. 1:00 played
                                    ' becomes a seek to 1:05.
                                    Case MediaItemControl.ActionEnum.SkipForward : .SeekActualPosition(.State.PlayedTimeActual + TimeSpan.FromSeconds(5))
                                    Case MediaItemControl.ActionEnum.SkipBack : .SeekActualPosition(.State.PlayedTimeActual - TimeSpan.FromSeconds(5))
                                    ' Preview follows the line: pressed turns it on, released
                                    ' (when a clear action exists) turns it off.
                                    Case MediaItemControl.ActionEnum.PreviewMode : .PreviewMode = isOn
                                End Select

                            End With

                        Else

                            ' With no player holding the media, only play and re-cue actions have
                            ' a fallback; every other action does nothing.
                            Select Case mediaControl.Action

                                Case MediaItemControl.ActionEnum.PlayStop, MediaItemControl.ActionEnum.PlayPause
                                    ' An id missing from the database gives Nothing and the press
                                    ' is ignored.
                                    Dim item As MediaItem = Me.MyriadDatabase.Media.ReadItem(mediaControl.MediaId)
                                    If item Is Nothing Then Exit Select

                                    Await My.Application.QuickPlayMediaItemAsync(item, New MyriadPlayoutCore5.QuickPlayParams(item))

                                Case MediaItemControl.ActionEnum.ReCue

                                    Dim item As MediaItem = Me.MyriadDatabase.Media.ReadItem(mediaControl.MediaId)
                                    If item Is Nothing Then Exit Select

                                    ' Same lookup as above, but the item is quick-cued rather than
                                    ' quick-played.
                                    Await My.Application.QuickCueMediaItemAsync(item, New MyriadPlayoutCore5.QuickPlayParams(item))

                            End Select

                        End If

                    Case HardwareManagerBase.LineAssignmentTypeEnum.Player
                        With My.Application.MediaEngine.MediaPlayers

                            Dim playerAssignment As PlayerControl = DirectCast(assignment, PlayerControl)
                            ' Player numbers start at 1: with 4 players, indices 1 to 4 are
                            ' accepted and 0 or 5 are ignored. And (not AndAlso) evaluates both
                            ' comparisons, which is harmless here.
                            If playerAssignment.PlayerIndex > 0 And playerAssignment.PlayerIndex <= .Players.Count Then

                                With .Players(playerAssignment.PlayerIndex)

                                    Select Case playerAssignment.Action
                                        Case PlayerControl.ActionEnum.RemoveFromDisplay
                                            'Do not allow to remove from display if Currently Playing & 'Prevent running media from being closed' = Yes
                                            If Me.CurrentUser?.Preferences?.Players?.PreventRunningMediaBeingClosed AndAlso .State.IsPlaying Then Exit Select
                                            ' If the preference chain yields Nothing (no user,
                                            ' preferences or player settings), the If condition is
                                            ' not True, so the close goes ahead.
                                            .Close() 'Not above 

                                        Case PlayerControl.ActionEnum.ReCue : .ReCue()
                                        ' Skips 5 seconds forward from the actual played time, as
                                        ' for media-item controls.
                                        Case PlayerControl.ActionEnum.SkipForward : .SeekActualPosition(.State.PlayedTimeActual + TimeSpan.FromSeconds(5))
                                        Case PlayerControl.ActionEnum.SkipBack : .SeekActualPosition(.State.PlayedTimeActual - TimeSpan.FromSeconds(5))
                                        Case PlayerControl.ActionEnum.PauseResume : .Pause()
                                        Case PlayerControl.ActionEnum.PlayStop : .Play()
                                        Case PlayerControl.ActionEnum.PlayPause : .PlayPause()
                                        Case PlayerControl.ActionEnum.PreviewMode : .PreviewMode = isOn
                                    End Select

                                End With 'mediaPlayers(playerAssignment.PlayerIndex)

                            End If 'playerAssignment.PlayerIndex

                        End With 'My.Application.MediaEngine.MediaPlayers

                    Case HardwareManagerBase.LineAssignmentTypeEnum.Recorder
                        With My.Application.MediaEngine.MediaRecorders

                            Dim recorderAssignment As RecorderControl = DirectCast(assignment, RecorderControl)
                            ' Only recorder device 1 is ever controlled, and only when the range
                            ' check against Devices.Count passes; extra recorders are not
                            ' reachable from a line.
                            If IsInRange(1, 1, .Devices.Count) Then

                                ' DirectCast throws an InvalidCastException if device 1 is not a
                                ' MediaRecorderAudio.
                                With DirectCast(.Devices(1), MediaRecorderAudio)

                                    Select Case recorderAssignment.Action
                                        Case RecorderControl.ActionEnum.StopStartRecord
                                            ' Starts a fresh recording when idle, resumes when
                                            ' paused, and does nothing while already recording or
                                            ' in any other status.
                                            If .Status = MediaRecorderAudio.StatusEnum.Idle Then
                                                .RequestRecordItem(New MediaRecorderAudio.RequestRecordItemParams(), MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                            ElseIf .Status = MediaRecorderAudio.StatusEnum.Paused Then
                                                .ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                            End If
                                        Case RecorderControl.ActionEnum.PauseStartRecord : .PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        Case RecorderControl.ActionEnum.ResumeRecording : .ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        Case RecorderControl.ActionEnum.DeleteRecording : .AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        Case RecorderControl.ActionEnum.SaveRecording
                                            'To Save to Report Cart, call RequestSaveRecording
                                            If .RecordedTimeActual > TimeSpan.Zero Then
                                                ' A recording with some recorded time is closed and
                                                ' saved; one of zero length is abandoned instead, so
                                                ' empty recordings are never kept.
                                                .CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                            Else
                                                .AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                            End If
                                    End Select

                                End With 'mediaRecorders.Devices(1)

                            End If 'mediaRecorders.Devices.Count

                        End With 'My.Application.MediaEngine.MediaRecorders

                    Case HardwareManagerBase.LineAssignmentTypeEnum.Command
                        'As of build 18.03.13824, only the default command is assignable to buttons from the button configurator
                        With DirectCast(assignment, CommandProcessorControl)

                            ' Pressing runs CommandText and releasing runs ClearedCommandText;
                            ' each is skipped when empty.
                            If isOn Then

                                ' Comparing with "" is True for any non-empty string; Nothing
                                ' compares equal to "" in Visual Basic, so a missing command is
                                ' skipped too.
                                If .CommandText > "" Then
                                    ' A service line's reference is its line number; another
                                    ' device's (such as "XKeys(8,4)") gives 0.
                                    Await My.Application.CommandProcessor.PerformCommandAsync(.CommandText, sourceReference:=CInt(Val(sourceReference)))
                                End If

                            Else 'cleared

                                If .ClearedCommandText > "" Then
                                    ' Val reads the leading number of the reference, e.g. "12"
                                    ' gives 12, and CInt passes it on as the command's source.
                                    Await My.Application.CommandProcessor.PerformCommandAsync(.ClearedCommandText, sourceReference:=CInt(Val(sourceReference)))
                                End If

                            End If

                        End With 'DirectCast(assignment, CommandProcessorControl)

                    Case HardwareManagerBase.LineAssignmentTypeEnum.Other
                        Select Case DirectCast(assignment, OtherControl).Action

                            Case OtherControl.ActionEnum.MultipleItemLoop 'Complete active multipl-item loop(s) if any found

                                ' The null-conditional chain exits quietly if the application,
                                ' media engine, player collection or players are not available.
                                If My.Application?.MediaEngine?.MediaPlayers?.Players IsNot Nothing Then

                                    ' Selects only players that have content and an active loop.
                                    ' ToList takes a snapshot, so the query is not re-run while
                                    ' loops are being completed.
                                    Dim activeLoopPlayers = My.Application.MediaEngine.MediaPlayers.Players.Values.Where(Function(p)
                                                                                                                             Return p.State.HasContent AndAlso p.State.HasActiveLoop
                                                                                                                         End Function).ToList()
                                    If activeLoopPlayers IsNot Nothing AndAlso activeLoopPlayers.Count > 0 Then
                                        For Each player In activeLoopPlayers
                                            ' Each loop is completed using its own JumpToEnd
                                            ' setting.
                                            player.CompleteActiveLoop(player.State.ActiveLoop.JumpToEnd)
                                        Next
                                    End If

                                End If

                        End Select

                End Select

        End Select

    End Sub

#End Region

#End Region

End Class

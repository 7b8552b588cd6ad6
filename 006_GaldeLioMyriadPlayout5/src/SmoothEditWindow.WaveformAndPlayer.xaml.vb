' Links the waveform display, the simple position progress bar and the local media player of the
' smooth edit window. Moving the waveform highlight, or dragging on the progress bar, seeks the
' player. Player events are queued onto the dispatcher so that command enablement is refreshed.
' Each command's can-execute function reads shared window state such as _EditorDoingAction,
' _ScanningWaveform, _PeakFile, _HasMediaSelection and _OpenEditorMode. When that state changes,
' RaiseCanExecuteChanged has to be called, as UpdateButtons and UpdateZoomButtons do. Zoom
' availability is judged against either the waveform display or the audio editor object, depending
' on which editor mode is open.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Converters
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.SmoothStream5
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports PSqAUDIOEDITOR2Lib
Imports Prism.Commands

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow

    ''' <summary>
    ''' Edit or highlight has changed.
    ''' </summary>
    Private Sub WaveFormDisplay_HighlightChangedEvent(sender As WaveformDisplay, sampleRangeChangedEventArgs As WaveformDisplay.SampleRangeChangedEventArgs) Handles WaveFormDisplay.HighlightChangedEvent
        ' Selection state and zoom enablement are refreshed before any seek, so they update even
        ' when the player is cued or has no peak file.
        WaveHighlightChanged()
        UpdateZoomButtons()

        If Me.Player.State.Status <> MediaPlayerState.StatusEnum.Cued Then
            'file has to be actually playing
            If WaveFormDisplay.PeakFile IsNot Nothing Then
                With WaveFormDisplay
                    Dim totalSamples As Integer = .PeakFile.CurrentHeader.AudioNumberSamples
                    ' Guards the division below; an empty peak file leaves the player position
                    ' unchanged.
                    If totalSamples = 0 Then Exit Sub
                    ' Maps the highlight start to a time by its fraction of the peak file's
                    ' samples, scaled by the media item's length. For example, sample 22050 of
                    ' 441000 is 0.05, and 0.05 of a 200 second item seeks to 10 seconds.
                    Dim playerSeconds As Double = Me.Player.State.MediaItem.TotalLength.TotalSeconds * (.HighlightFirstSample / totalSamples)
                    Player.SeekActualPosition(TimeSpan.FromSeconds(playerSeconds), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
                End With
            End If
        End If
    End Sub

    Private Sub WaveFormDisplay_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles WaveFormDisplay.MouseDoubleClick
        ' A double-click anywhere on the waveform selects the whole audio.
        AudioSelectAll()
    End Sub

    Private Sub WaveFormDisplay_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles WaveFormDisplay.MouseDown
        ' Gives the waveform keyboard focus on any press, so key input goes to it rather than to
        ' the previously focused control.
        WaveFormDisplay.Focus()
    End Sub

    Public ReadOnly Property OpenFullEditCommand As DelegateCommand
        Get
            Return _OpenFullEditCommand
        End Get
    End Property

    Private Function CanExecuteOpenFullEdit() As Boolean
        ' Opening the full editor is blocked while another editor action is running.
        If _EditorDoingAction Then Return False

        Return True
    End Function

    Private Sub ExecuteOpenFullEdit()
        OpenFullEditor(DetailsFlagsEnum.None)
    End Sub

    Public Property ScanWaveformCommand As DelegateCommand
        Get
            Return _ScanWaveformCommand
        End Get
        Set(value As DelegateCommand)
            _ScanWaveformCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Scanning is refused while a scan is already in progress, while an editor action is running,
    ''' or when the media content is missing.
    ''' </summary>
    Private Function CanScanWaveform() As Boolean
        If _ScanningWaveform Then Return False
        If _EditorDoingAction Then Return False

        If _MediaItem Is Nothing OrElse
                _MediaItem.ContentExists = MediaItem.ContentExistsEnum.NotFound Then Return False

        ' With no peak file yet, a first scan is allowed; an existing peak file blocks only while
        ' it is still scanning itself.
        If _PeakFile Is Nothing Then Return True
        If _PeakFile.Scanning Then Return False

        Return True
    End Function

    Private Sub SimplePositionProgressBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles SimplePositionProgressBar.MouseDown
        ' Reuses the move handler so that a single click seeks at once, not only a drag.
        SimplePositionProgressBar_MouseMove(sender, e)
    End Sub

    Private Sub SimplePositionProgressBar_MouseMove(sender As Object, e As MouseEventArgs) Handles SimplePositionProgressBar.MouseMove
        ' Seeking happens only while the left or right button is held, so plain hovering does
        ' nothing.
        If e.LeftButton <> Windows.Input.MouseButtonState.Released Or e.RightButton <> Windows.Input.MouseButtonState.Released Then
            If Player Is Nothing Then Exit Sub

            ' A cued player is not seeked from the bar, matching the waveform highlight handler.
            If Player.State.Status = MyriadMediaEngineCore5.MediaPlayerState.StatusEnum.Cued Then Exit Sub
            Dim sndr As ProgressBar = TryCast(sender, ProgressBar)

            If sndr IsNot Nothing Then
                Dim pos As Point = e.GetPosition(sndr)
                ' Converts the pointer's x position to a percentage of the bar width. For example,
                ' x = 150 on a 600 pixel bar seeks to 25%.
                Player.SeekActualPercent((100 * pos.X) / sndr.ActualWidth, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
            End If
        End If
    End Sub

    Public ReadOnly Property Player As MediaPlayerLocal
        Get
            Return _Player
        End Get
    End Property

    Private Sub _Player_ActionEvent(sender As MediaPlayerBase, playerEventArgs As MediaPlayerState.PlayerEventArgs) Handles _Player.ActionEvent
        ' BeginInvoke queues the refresh on the window's dispatcher without blocking the thread
        ' that raised the player event.
        Me.Dispatcher.BeginInvoke(Sub()
                                      UpdateButtons()
                                  End Sub)
    End Sub

    Private Sub _Player_ActualPositionChangedEvent(sender As MediaPlayerBase, e As AudioPlayer.PositionChangedEventArgs) Handles _Player.ActualPositionChangedEvent
        Me.Dispatcher.BeginInvoke(Sub()
                                  End Sub)
    End Sub

    Private Sub _Player_CurrentLevelsChanged(sender As MediaPlayerBase, levels As LevelsStructure) Handles _Player.CurrentLevelsChanged
        ' Levels are kept only while playing; in any other status they are set to Nothing, so
        ' level bindings stop showing stale values.
        If Player.State.Status = MediaPlayerState.StatusEnum.Playing Then
            Me.CurrentLevels = levels
        Else
            Me.CurrentLevels = Nothing
        End If
    End Sub

    Public Property CurrentLevels As LevelsStructure
        Get
            Return _CurrentLevels
        End Get
        Set(value As LevelsStructure)
            ' Skips the notification when the levels are unchanged, which avoids redundant binding
            ' updates on every level event.
            If _CurrentLevels.Equals(value) Then Return
            _CurrentLevels = value
            NotifyPropertyChanged("CurrentLevels")
        End Set
    End Property

    Public Sub UpdateButtons()
        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.AudioeditorObject
                With _AxEditor
                    Select Case .Status

                        Case Else
                    End Select
                End With

            Case Else
                Select Case Player.State.Status

                    Case MyriadMediaEngineCore5.MediaPlayerState.StatusEnum.Cued
                    Case MyriadMediaEngineCore5.MediaPlayerState.StatusEnum.Paused
                        If Player.State.PlayedTimeActual = TimeSpan.Zero Then

                        End If

                End Select
        End Select

        ' Regardless of editor mode or player status, every transport, record and editor command
        ' re-queries its can-execute state on the application dispatcher.
        Application.Current.Dispatcher.BeginInvoke(
              Sub()
                  FindExtroCommand.RaiseCanExecuteChanged()
                  SeekStartCommand.RaiseCanExecuteChanged()
                  PlayPauseCommand.RaiseCanExecuteChanged()
                  PlayIntroCommand.RaiseCanExecuteChanged()
                  PlayHookCommand.RaiseCanExecuteChanged()
                  PlayEndingCommand.RaiseCanExecuteChanged()
                  StopPlaybackCommand.RaiseCanExecuteChanged()
                  SeekForwardCommand.RaiseCanExecuteChanged()
                  SeekBackwardCommand.RaiseCanExecuteChanged()
                  SeekEndCommand.RaiseCanExecuteChanged()
                  RecordActionCommand.RaiseCanExecuteChanged()
                  AudioEditorActionCommand.RaiseCanExecuteChanged()
              End Sub)
    End Sub

    ''' <summary>
    '''  Fired when the zoom buttons need updating due to edit selection changing
    ''' </summary>
    Private Sub UpdateZoomButtons()
        ' Only the zoom command is re-evaluated here, because highlight changes affect just
        ' selection-based zoom availability.
        Application.Current.Dispatcher.BeginInvoke(
            Sub()

                ZoomCommand.RaiseCanExecuteChanged()

            End Sub)
    End Sub

    Public Property ZoomCommand As DelegateCommand(Of SmoothEditZoomModeEnum?)
        Get
            Return _ZoomCommand
        End Get
        Set(value As DelegateCommand(Of SmoothEditZoomModeEnum?))
            _ZoomCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Decides per zoom mode whether zooming is possible, using the waveform display in sound mode
    ''' and the audio editor's view position in audio editor object mode.
    ''' </summary>
    Private Function CanZoom(mode As SmoothEditZoomModeEnum?) As Boolean
        Select Case _OpenEditorMode
            Case EditMediaTypeEnum.Sound
                With Me.WaveFormDisplay
                    If .PeakFile Is Nothing Then Return False
                    Select Case mode
                        Case Is = SmoothEditZoomModeEnum.ZoomOut, Is = SmoothEditZoomModeEnum.ZoomOutFull
                            ' Zoom out stays enabled when the view is scrolled away from the
                            ' start, even if the display itself reports that it cannot zoom
                            ' further out.
                            Return (.CurrentViewStart <> TimeSpan.Zero) Or .CanZoomOut
                        Case Is = SmoothEditZoomModeEnum.ZoomIn
                            Return .CanZoomIn
                        Case Is = SmoothEditZoomModeEnum.SelectionView
                            Return (_HasMediaSelection)
                        Case Is = SmoothEditZoomModeEnum.PlayerView
                            Return True
                        Case Is = SmoothEditZoomModeEnum.AllView
                            Return True
                        ' A null or unrecognised mode matches no Case Is test and disables the
                        ' command.
                        Case Else
                            Return False
                    End Select
                End With

            Case EditMediaTypeEnum.AudioeditorObject
                With _AxEditor.Editor.Position
                    Select Case mode
                        Case Is = SmoothEditZoomModeEnum.ZoomOut, Is = SmoothEditZoomModeEnum.ZoomOutFull
                            ' A view with StartView 0 and EndView equal to TotalSamples already
                            ' shows everything, so zoom out is disabled. For example, with 0 to
                            ' 441000 of 441000 samples it returns False.
                            Return (.StartView <> 0) Or (.EndView <> .TotalSamples)
                        Case Is = SmoothEditZoomModeEnum.ZoomIn
                            ' Zooming in needs at least one sample loaded in the editor.
                            Return (.TotalSamples > 0)
                        Case Is = SmoothEditZoomModeEnum.SelectionView
                            Return (_HasMediaSelection)
                        Case Is = SmoothEditZoomModeEnum.PlayerView
                            Return True
                        Case Is = SmoothEditZoomModeEnum.AllView
                            Return True
                        Case Else
                            Return False
                    End Select
                End With

            ' Editor modes other than sound and audio editor object have no zoom at all.
            Case Else
                Return False

        End Select

    End Function

End Class

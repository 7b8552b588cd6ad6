' Provides the edit window's transport controls: play/pause, stop, seeking, playing the hook,
' intro or ending, and the rules that enable these commands and recording. When _OpenEditorMode is
' Psq, each action drives the audio editor control, working in samples on its Position object and
' recording the outcome in TransportStatus; otherwise it drives _Player in TimeSpan units and
' leaves TransportStatus alone. The DelegateCommand properties pair with the Can* functions that
' gate them, and CanPlayHook and CanPlayIntro build on CanPlayPauseSeek. PlayHook and PlayIntro
' depend on a fixed order: seek, select, set PlayMode, and only then start playback.
Imports System.ComponentModel
Imports System.Windows.Input
Imports Prism.Commands
Imports DevComponents.WpfRibbon
Imports GaldeLio.MyriadAXWrappers5
Imports GaldeLio.MyriadAXWrappers5.PSQAudioEditorAx
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports MediaItem = GaldeLio.MyriadMediaEngineCore5.MediaItem

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

#Region "Properties"

#Region " Player control "
    ''' <summary>
    ''' True only when an item is loaded and its content type is audio; with no item it is False
    ''' rather than failing.
    ''' </summary>
    Public ReadOnly Property IsPlayableContentType() As Boolean
        Get
            Return _MediaItem IsNot Nothing _
                AndAlso _MediaItem.ContentType = MediaItem.ContentTypesEnum.Audio
        End Get
    End Property

    ''' <summary>
    ''' Setting the same value does nothing, so playback is not stopped needlessly. A real change
    ''' while Playing stops first, because the mode is only passed to the editor's Play when
    ''' playback starts.
    ''' </summary>
    Public Property PlayMode As PlayModeEnum
        Get
            Return _PlayMode
        End Get
        Set(ByVal value As PlayModeEnum)
            If _PlayMode.Equals(value) Then Return

            If (TransportStatus = SmoothEditTransportStatusEnum.Playing) Then StopPlayback()
            _PlayMode = value
            NotifyPropertyChanged(NameOf(PlayMode))
        End Set
    End Property

    ''' <summary>
    ''' Raises a change notification only when the value really changes. In this file it is assigned
    ''' only on the Psq editor paths; the player branches never update it.
    ''' </summary>
    Public Property TransportStatus As SmoothEditTransportStatusEnum
        Get
            TransportStatus = _TransportStatus
        End Get
        Private Set(ByVal newStatus As SmoothEditTransportStatusEnum)
            If _TransportStatus.Equals(newStatus) Then Return

            _TransportStatus = newStatus
            NotifyPropertyChanged(NameOf(TransportStatus))
        End Set
    End Property

    Public Property PlayPauseCommand As DelegateCommand

    ''' <summary>
    ''' Needs a loaded item with length; in Psq mode it also refuses while the editor is recording.
    ''' </summary>
    Private Function CanPlayPauseSeek() As Boolean
        Return _MediaItem IsNot Nothing AndAlso _MediaItem.HasLength AndAlso
            ((_OpenEditorMode <> EditMediaTypeEnum.Psq) OrElse (_AxEditor.Status <> PSQAudioEditorStatus.PSqAudioEditorRecording))
    End Function

    ''' <summary>
    ''' Do the necessary when user clicks / taps / presses the Play-Pause button.
    ''' </summary>
    Private Sub PlayPauseToggle()

        ' The Psq path works on the editor's sample positions; the other path delegates to
        ' _Player, which tracks its own state.
        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            With _AxEditor.Editor.Position
                ' Only a start without a selection tests the visible view span; a selection plays
                ' at any length.
                If (Not _HasMediaSelection) AndAlso (.EndView - .StartView < .SecToSamples(10)) Then

                    ' Don't play something that's less than ten seconds long.
                    Return
                End If

                ' Locked is treated as playing, so it pauses; Paused continues; any other status
                ' counts as stopped. Each editor call is wrapped so a failure is swallowed, and
                ' TransportStatus changes only if the call returned.
                Select Case _AxEditor.Status
                    Case PSQAudioEditorStatus.PSqAudioEditorLocked
                        Try
                            _AxEditor.Pause()
                            TransportStatus = SmoothEditTransportStatusEnum.Paused
                        Catch ex As Exception
                        End Try
                    Case PSQAudioEditorStatus.PSqAudioEditorPaused
                        Try
                            _AxEditor.Continue()
                            TransportStatus = SmoothEditTransportStatusEnum.Playing
                        Catch ex As Exception
                        End Try
                    Case Else
                        ' We were stopped, so lets set a sensible position
                        ' (a) if we are at the end of the file
                        ' (b) if we've completed a previous intro or ending
                        If .CurrentPosition >= .TotalSamples Then
                            ' A cursor at or beyond TotalSamples restarts from the media start,
                            ' converted to samples; otherwise play begins at the current selection
                            ' start.
                            .CurrentPosition = _AxEditor.GetSamplesFromTime(_MediaItem.MediaLength.Start)
                        Else
                            .CurrentPosition = .StartSelect
                        End If
                        Try
                            _AxEditor.Play(_PlayMode)
                            TransportStatus = SmoothEditTransportStatusEnum.Playing
                        Catch ex As Exception
                        End Try
                End Select
            End With

            ' Refreshes button state after the status change, then returns keyboard focus to the
            ' editor; a focus failure is ignored.
            UpdateButtons()
            Try
                _AxEditor.Focus()
            Catch ex As Exception
            End Try
        Else
            ' Player statuses other than the four listed, such as stopped, cause no action here.
            Select Case _Player.State.Status
                Case MediaPlayerState.StatusEnum.Paused, MediaPlayerState.StatusEnum.Idle, MediaPlayerState.StatusEnum.Cued
                    _Player.Play()
                Case MediaPlayerState.StatusEnum.Playing
                    _Player.Pause()
            End Select
        End If
    End Sub

    Public Property PlayHookCommand As DelegateCommand

    ''' <summary>
    ''' AndAlso stops after CanPlayPauseSeek, so _MediaItem is known to be non-null before Hook is
    ''' read.
    ''' </summary>
    Private Function CanPlayHook() As Boolean
        Return CanPlayPauseSeek() AndAlso _MediaItem.Hook.HasLength
    End Function

    ''' <summary>
    ''' Seeking collapses the selection, so the hook selection must be set afterwards. If playback
    ''' is running and the mode differs, setting PlayMode stops it and the toggle restarts it. If
    ''' the mode already matches and playback is running, play just continues from the new point.
    ''' </summary>
    Private Sub PlayHook()
        If _MediaItem IsNot Nothing Then

            SeekToPosition(_MediaItem.Hook.Start)

            SetSelection(_MediaItem.Hook.Start, _MediaItem.Hook.Length)

            PlayMode = PlayModeEnum.PlayMediaSelection

            If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then PlayPauseToggle()
        End If
    End Sub

    Public Property PlayIntroCommand As DelegateCommand

    Private Function CanPlayIntro() As Boolean
        Return CanPlayPauseSeek() AndAlso _MediaItem.Intro.HasLength
    End Function

    ''' <summary>
    ''' Same sequence as PlayHook, using the intro's start and length.
    ''' </summary>
    Private Sub PlayIntro()
        If _MediaItem IsNot Nothing Then

            SeekToPosition(_MediaItem.Intro.Start)

            SetSelection(_MediaItem.Intro.Start, _MediaItem.Intro.Length)

            PlayMode = PlayModeEnum.PlayMediaSelection

            If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then PlayPauseToggle()
        End If
    End Sub

    Public Property PlayEndingCommand As DelegateCommand

    ''' <summary>
    ''' Keeps the current PlayMode and selection. Example: item ends at 3:00 and extro starts at
    ''' 2:59.95, which is at least 2:59.9, so the seek goes to 2:44.95. An extro at 2:30 seeks to
    ''' 2:28. SeekToPosition clamps a result below zero to zero.
    ''' </summary>
    Private Sub PlayEnding()
        If _MediaItem IsNot Nothing Then
            With _MediaItem

                ' Try to begin two seconds before the start of the extro. 
                ' Unless the extro is the last thing in the item, in which case 
                ' try to go back 15 seconds.

                If .Extro.Start >= (.MediaLength.End - TimeSpan.FromSeconds(0.1)) Then
                    SeekToPosition(.Extro.Start - TimeSpan.FromSeconds(15))
                Else
                    SeekToPosition(.Extro.Start - TimeSpan.FromSeconds(2))
                End If

                ' When already playing, the seek alone moves playback, so the toggle would pause
                ' it instead.
                If TransportStatus <> SmoothEditTransportStatusEnum.Playing Then PlayPauseToggle()
            End With
        End If

    End Sub 'PlayEnding

    ''' <summary>
    ''' Clamps to the range zero to TotalLength, so -5s becomes zero, then collapses the selection
    ''' to a zero-length point there.
    ''' </summary>
    Private Sub SeekToPosition(ByVal position As TimeSpan)
        If _MediaItem IsNot Nothing Then
            position = ToRange(position, TimeSpan.Zero, _MediaItem.TotalLength)
            SetSelection(position, TimeSpan.Zero)

            If _OpenEditorMode = EditMediaTypeEnum.Psq Then
                _AxEditor.Editor.Position.CurrentPosition = _AxEditor.GetSamplesFromTime(position)

                UpdateButtons()
                Try
                    _AxEditor.Focus()
                Catch ex As Exception
                End Try
            Else
                ' The status is tested as bit flags: the player seeks only when the Stopped bit is
                ' clear.
                If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                    _Player.SeekActualPosition(position)
                End If
            End If
        End If

    End Sub 'SeekToPosition

    Public Property SeekStartCommand As DelegateCommand

    ''' <summary>
    ''' The Psq path moves the cursor to the media start and scrolls the view back if the cursor
    ''' lies before it. The player path seeks to zero rather than to MediaLength.Start.
    ''' </summary>
    Private Sub SeekStart()
        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            With _AxEditor.Editor.Position
                .CurrentPosition = _AxEditor.GetSamplesFromTime(_MediaItem.MediaLength.Start)
                If .StartView > .CurrentPosition Then
                    .StartView = .CurrentPosition
                End If
            End With

            UpdateButtons()
            Try
                _AxEditor.Focus()
            Catch ex As Exception
            End Try
        Else
            If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                _Player.SeekActualPosition(TimeSpan.Zero)
            End If
        End If
    End Sub

    Public Property SeekEndCommand As DelegateCommand

    ''' <summary>
    ''' When the end lies past the view, the view shifts but keeps its width. Example: view
    ''' 1000–5000 with cursor 9000 shifts by 4000 to 5000–9000.
    ''' </summary>
    Private Sub SeekEnd()
        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            With _AxEditor.Editor.Position
                .CurrentPosition = _AxEditor.GetSamplesFromTime(_MediaItem.MediaLength.End)
                If .StartView > .CurrentPosition Then
                    .StartView = .CurrentPosition
                ElseIf .EndView < .CurrentPosition Then
                    .StartView = .StartView + (.CurrentPosition - .EndView)
                    .EndView = .CurrentPosition
                End If
            End With

            UpdateButtons()
            Try
                _AxEditor.Focus()
            Catch ex As Exception
            End Try
        Else
            If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                _Player.SeekActualPosition(_Player.State.MediaItem.MediaLength.End)
            End If
        End If
    End Sub

    Public Property StopPlaybackCommand As DelegateCommand

    ''' <summary>
    ''' With no item, returns False. In Psq mode, Locked or Paused allows stop when the item has
    ''' length, and Recording always allows it. The player allows stop only while Paused or Playing.
    ''' </summary>
    Private Function CanStopPlayback() As Boolean
        If _MediaItem IsNot Nothing Then
            If _OpenEditorMode = EditMediaTypeEnum.Psq Then
                With _AxEditor.Editor
                    Select Case _AxEditor.Status
                        Case PSQAudioEditorStatus.PSqAudioEditorLocked, PSQAudioEditorStatus.PSqAudioEditorPaused
                            Return (_MediaItem.HasLength)
                        Case PSQAudioEditorStatus.PSqAudioEditorRecording
                            Return True
                        Case Else
                            Return False
                    End Select
                End With
            Else
                Select Case _Player.State.Status
                    Case MediaPlayerState.StatusEnum.Paused, MediaPlayerState.StatusEnum.Playing
                        Return _MediaItem.HasLength
                    Case Else
                        Return False
                End Select
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' wasPlaying holds whether the editor was recording, read before Stop changes the status. Only
    ''' then are fade times checked via CheckAndUpdateTimes.
    ''' </summary>
    Private Sub StopPlayback()
        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            Dim wasPlaying As Boolean = _AxEditor.Status = PSQAudioEditorStatus.PSqAudioEditorRecording
            _AxEditor.Stop()
            TransportStatus = SmoothEditTransportStatusEnum.Stopped
            ' Check for Fade in / out times.
            If wasPlaying Then
                CheckAndUpdateTimes(True)
            End If

            UpdateButtons()
            Try
                _AxEditor.Focus()
            Catch ex As Exception
            End Try
        Else
            ' On the player path, stopping pauses and seeks back to SelectedStartTime, so the next
            ' play resumes from the selection start; this is skipped when the Stopped bit is set.
            If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                _Player.Pause()
                _Player.SeekActualPosition(SelectedStartTime)
            End If
        End If
    End Sub

    Public Property PlayStopCommand As DelegateCommand

    ''' <summary>
    ''' Reads the backing field, so it acts on the status last recorded by the Psq paths.
    ''' </summary>
    Private Sub PlayStopToggle()
        Select Case _TransportStatus
            Case SmoothEditTransportStatusEnum.Stopped, SmoothEditTransportStatusEnum.Paused
                PlayPauseToggle()
            Case SmoothEditTransportStatusEnum.Playing
                StopPlayback()
        End Select
    End Sub

    Public Property SeekForwardCommand As DelegateCommand

    ''' <summary>
    ''' Default step is 1s, Shift gives 5s and Ctrl gives 0.25s. Ctrl is tested last, so Ctrl+Shift
    ''' also gives 0.25s.
    ''' </summary>
    Public Sub SeekForward()
        Dim seekAmount As TimeSpan = TimeSpan.FromSeconds(1)

        If (Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift)) Then
            seekAmount = TimeSpan.FromSeconds(5)
        End If

        If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
            seekAmount = TimeSpan.FromSeconds(0.25)
        End If

        SeekForward(seekAmount)
    End Sub

    ''' <summary>
    ''' A zero or negative amount is ignored. The editor seeks only in statuses ordered at or below
    ''' Locked, and the cursor is clamped to zero through TotalSamples. If it was Locked, Play is
    ''' called without a mode to resume. The player clamps to the media end, so 2:59.5 plus 1s on a
    ''' 3:00 item gives 3:00.
    ''' </summary>
    Public Sub SeekForward(ByVal seekAmount As TimeSpan)
        If (seekAmount <= TimeSpan.Zero) Then Return
        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            With _AxEditor.editor
                Dim playstatus As Boolean = (.Status = PSQAudioEditorStatus.PSqAudioEditorLocked)
                If .Status <= PSQAudioEditorStatus.PSqAudioEditorLocked Then
                    .Position.CurrentPosition = ToRange((.Position.CurrentPosition + _AxEditor.GetSamplesFromTime(seekAmount)), 0, .Position.TotalSamples)
                    ' Resume play status if necessary.
                    If playstatus Then
                        _AxEditor.Play()
                        UpdateButtons()
                    End If
                End If
            End With

        Else
            If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                With _Player
                    Dim Pos As TimeSpan = .State.PlayedTimeActual + seekAmount
                    .SeekActualPosition(ToRange(Pos, TimeSpan.Zero, .State.MediaItem.MediaLength.End))
                End With
            End If
        End If
    End Sub

    Public Property SeekBackwardCommand As DelegateCommand

    Public Sub SeekBackward()
        Dim seekAmount As TimeSpan = TimeSpan.FromSeconds(1)

        If (Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift)) Then
            seekAmount = TimeSpan.FromSeconds(5)
        End If

        If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
            seekAmount = TimeSpan.FromSeconds(0.25)
        End If

        SeekBackward(seekAmount)
    End Sub

    ''' <summary>
    ''' Mirrors SeekForward in reverse. On the player, 0.5s minus 1s clamps to zero; on the editor,
    ''' the clamp holds the cursor at sample zero.
    ''' </summary>
    Public Sub SeekBackward(ByVal seekAmount As TimeSpan)
        If (seekAmount <= TimeSpan.Zero) Then Return

        If _OpenEditorMode = EditMediaTypeEnum.Psq Then
            With _AxEditor
                Dim playstatus As Boolean = (.Status = PSQAudioEditorStatus.PSqAudioEditorLocked)

                If .Status <= PSQAudioEditorStatus.PSqAudioEditorLocked Then
                    With .Editor.Position
                        .CurrentPosition = ToRange((.CurrentPosition - _AxEditor.GetSamplesFromTime(seekAmount)), 0, .TotalSamples)
                    End With
                    ' Resume play status if necessary.
                    If playstatus Then
                        _AxEditor.Play()
                        UpdateButtons()
                    End If
                End If
            End With
        Else
            If (_Player.State.Status And MediaPlayerState.StatusEnum.Stopped) = 0 Then
                With _Player
                    Dim Pos As TimeSpan = .State.PlayedTimeActual - seekAmount
                    .SeekActualPosition(ToRange(Pos, TimeSpan.Zero, .State.MediaItem.MediaLength.End))
                End With
            End If
        End If
    End Sub

    Public Property RecordActionCommand() As DelegateCommand

    ''' <summary>
    ''' False with no item or while loading. In Psq mode it is disabled while the editor is Locked
    ''' or Paused and enabled while Recording, so recording can be ended. Otherwise it requires a
    ''' positive MediaId.
    ''' </summary>
    Private Function CanRecord() As Boolean
        If _MediaItem Is Nothing Then Return False
        If _IsLoading Then Return False

        Select Case OpenEditorMode
            Case EditMediaTypeEnum.Psq
                Select Case _AxEditor.Status
                    Case PSQAudioEditorStatus.PSqAudioEditorLocked, PSQAudioEditorStatus.PSqAudioEditorPaused
                        Return False
                    Case PSQAudioEditorStatus.PSqAudioEditorRecording
                        Return True
                    Case Else
                        Return (_MediaItem.MediaId > 0)
                End Select
            Case Else
                Return (_MediaItem.MediaId > 0)
        End Select

    End Function


#End Region


#End Region

End Class

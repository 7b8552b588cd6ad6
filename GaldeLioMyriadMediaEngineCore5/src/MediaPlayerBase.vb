''' <summary>
''' A player of the media engine: its number, its state and the events it raises. Before an
''' action it raises PreviewActionEvent, and a handler that sets Handled stops the action.
''' </summary>
Public MustInherit Class MediaPlayerBase

    ''' <summary>
    ''' How an item is to be cued or played.
    ''' </summary>
    <DataContract>
    Public Class ItemParams
        <DataMember> Public Property ActionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum
        ''' <summary>
        ''' Where the request came from (a remote control, the playout service ...).
        ''' </summary>
        <DataMember> Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum

        Public Sub New()
        End Sub

        Public Sub New(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum, playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum)
            Me.ActionSource = actionSource
            Me.PlayMediaSource = playMediaSource
        End Sub
    End Class

    Public Event MediaItemChangedEvent(sender As MediaPlayerBase, newMediaItem As MediaItem)
    Public Event PreviewActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event CurrentVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single)
    Public Event DefaultVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single)
    Public Event PositionChangedEvent(sender As MediaPlayerBase, state As MediaPlayerState)
    Public Event PlayerError(sender As MediaPlayerBase, e As SmoothStream5.AudioPlayer.PlayerErrorEventArgs)
    Public Event ActualPositionChangedEvent(sender As MediaPlayerBase, e As SmoothStream5.AudioPlayer.PositionChangedEventArgs)
    Public Event CurrentLevelsChanged(sender As MediaPlayerBase, levels As Multimedia5.LevelsStructure)

    ''' <summary>
    ''' The player's number in the engine, from 1.
    ''' </summary>
    Public ReadOnly Property Reference As Integer

    Public ReadOnly Property State As New MediaPlayerState

    Private _ReportErrors As Boolean = True

    Protected Sub New(reference As Integer)
        Me.Reference = reference
    End Sub

    ''' <summary>
    ''' Whether errors are also shown to the user (True) or only logged.
    ''' </summary>
    Public Sub SetReportErrors(reportErrors As Boolean)
        _ReportErrors = reportErrors
    End Sub

    ''' <summary>
    ''' The playout program's reference of the log item the player holds (0 for none).
    ''' </summary>
    Public Property LogReference As Long

    ''' <summary>
    ''' The id of the item (or list) the player holds, 0 when empty.
    ''' </summary>
    Public ReadOnly Property MediaId As Integer
        Get
            Dim item = State.MediaItem
            Return If(item Is Nothing, 0, item.MediaId)
        End Get
    End Property

    Public MustOverride Property CurrentVolume As Single

    ''' <summary>
    ''' Items cued from now on play on the preview output.
    ''' </summary>
    Public MustOverride Property PreviewMode As Boolean

    Public MustOverride Function Close(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function CueItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
    Public MustOverride Function CueList(mediaList As MediaList, params As ItemParams) As Boolean
    Public MustOverride Function PlayItem(newMediaItem As MediaItem, Optional params As ItemParams = Nothing) As Boolean
    Public MustOverride Function ReCue(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function Play(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function Pause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function SeekActualPosition(newPosition As TimeSpan, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function SeekActualPercent(seekPercentage As Double, Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
    Public MustOverride Function Fade(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
    Public MustOverride Function FadeTo(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Boolean
    Public MustOverride Function CompleteActiveLoop(jumpToLoopEnd As Boolean) As Boolean

    ''' <summary>
    ''' Plays a cued or paused player and pauses a playing one.
    ''' </summary>
    Public Function PlayPause(Optional actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Unknown) As Boolean
        Return If(State.Status = MediaPlayerState.StatusEnum.Playing, Pause(actionSource), Play(actionSource))
    End Function

    ''' <summary>
    ''' Preview was asked for (by a command); PreviewMode is whether the player plays to preview.
    ''' </summary>
    Public Property RequestPreviewMode As Boolean

    Protected Function NewEventArgs(action As MediaPlayerState.PlayerEventArgs.ActionEnum, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As MediaPlayerState.PlayerEventArgs
        Return New MediaPlayerState.PlayerEventArgs With {.PlayerReference = Reference, .Action = action, .ActionSource = actionSource,
                                                          .MediaItem = State.MediaItem, .Position = State.PlayedTimeActual}
    End Function

    ''' <summary>
    ''' Raises PreviewActionEvent and returns True when no handler has taken the action over.
    ''' </summary>
    Protected Function PreviewAction(action As MediaPlayerState.PlayerEventArgs.ActionEnum, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean
        Dim e = NewEventArgs(action, actionSource)
        RaiseEvent PreviewActionEvent(Me, e)
        Return Not e.Handled
    End Function

    Protected Sub RaiseAction(e As MediaPlayerState.PlayerEventArgs)
        RaiseEvent ActionEvent(Me, e)
    End Sub

    Protected Sub RaiseMediaItemChanged(newMediaItem As MediaItem)
        RaiseEvent MediaItemChangedEvent(Me, newMediaItem)
    End Sub

    Protected Sub RaiseCurrentVolumeChanged(newVolume As Single)
        RaiseEvent CurrentVolumeChangedEvent(Me, newVolume)
    End Sub

    Protected Sub RaiseDefaultVolumeChanged(newVolume As Single)
        RaiseEvent DefaultVolumeChangedEvent(Me, newVolume)
    End Sub

    Protected Sub RaisePositionChanged()
        RaiseEvent PositionChangedEvent(Me, State)
    End Sub

    ''' <summary>
    ''' Raises ActualPositionChangedEvent with the position in the audio and CurrentLevelsChanged
    ''' with the levels (left, right) of the audio playing there.
    ''' </summary>
    Protected Sub RaiseActualPositionAndLevels(position As TimeSpan, duration As TimeSpan, left As Double, right As Double)
        RaiseEvent ActualPositionChangedEvent(Me, New SmoothStream5.AudioPlayer.PositionChangedEventArgs(position, duration))
        RaiseEvent CurrentLevelsChanged(Me, New Multimedia5.LevelsStructure(left, right))
    End Sub

    ''' <summary>
    ''' Logs the error (shown to the user too while errors are reported) and raises PlayerError.
    ''' </summary>
    Protected Sub RaisePlayerError(what As String, ex As Exception)
        ___BRDebug.ReportError(what, ex, Not _ReportErrors)
        RaiseEvent PlayerError(Me, New SmoothStream5.AudioPlayer.PlayerErrorEventArgs($"Error {what}: {ex.Message}", ex.HResult))
    End Sub

End Class

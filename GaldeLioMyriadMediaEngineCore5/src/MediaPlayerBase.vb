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
    End Class

    Public Event MediaItemChangedEvent(sender As MediaPlayerBase, newMediaItem As MediaItem)
    Public Event PreviewActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)
    Public Event CurrentVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single)
    Public Event DefaultVolumeChangedEvent(sender As MediaPlayerBase, newVolume As Single)
    Public Event PositionChangedEvent(sender As MediaPlayerBase, state As MediaPlayerState)
    Public Event PlayerError(sender As MediaPlayerBase, e As SmoothStream5.AudioPlayer.PlayerErrorEventArgs)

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

    Public MustOverride Function Close(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean
    Public MustOverride Function CueList(mediaList As MediaList, params As ItemParams) As Boolean
    Public MustOverride Function Play(actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Boolean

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
    ''' Logs the error (shown to the user too while errors are reported) and raises PlayerError.
    ''' </summary>
    Protected Sub RaisePlayerError(what As String, ex As Exception)
        ___BRDebug.ReportError(what, ex, Not _ReportErrors)
        RaiseEvent PlayerError(Me, New SmoothStream5.AudioPlayer.PlayerErrorEventArgs($"Error {what}: {ex.Message}", ex.HResult))
    End Sub

End Class

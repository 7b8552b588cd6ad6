''' <summary>
''' A player's state in short, as the engine host reports it.
''' </summary>
<DataContract>
Public Class MediaPlayerSummaryState

    <DataMember> Public Property PlayerReference As Integer

    <DataMember> Public Property Status As MediaPlayerState.StatusEnum

    <DataMember> Public Property MediaId As Integer

    <DataMember> Public Property PlayedTimeActual As TimeSpan

    <DataMember> Public Property RemainingTimeActual As TimeSpan

    ''' <summary>
    ''' Copies the player's reference and its state's status, media id and times as they are at the
    ''' call; later changes show only after another call.
    ''' </summary>
    Public Sub ReadFromPlayer(player As MediaPlayerBase)
        PlayerReference = player.Reference
        With player.State
            Status = .Status
            ' A player holding no item reports MediaId 0.
            MediaId = If(.MediaItem Is Nothing, 0, .MediaItem.MediaId)
            PlayedTimeActual = .PlayedTimeActual
            RemainingTimeActual = .RemainingTimeActual
        End With
    End Sub

End Class

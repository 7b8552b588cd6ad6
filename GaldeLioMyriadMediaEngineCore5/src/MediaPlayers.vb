''' <summary>
''' The media engine's players, keyed by their reference (1 to NumberPlayers).
''' </summary>
Public Class MediaPlayers

    Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerBase)

    Public ReadOnly Property NumberPlayers As Integer
        Get
            Return Players.Count
        End Get
    End Property

    ''' <summary>
    ''' The first player (other than ignorePlayerReference) holding the item or list mediaId in
    ''' one of the given states; Nothing when there is none.
    ''' </summary>
    Public Function GetPlayerByMediaId(mediaId As Integer, Optional ignorePlayerReference As Integer = 0, Optional status As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.Cued Or MediaPlayerState.StatusEnum.Running) As MediaPlayerBase
        Return Players.Values.FirstOrDefault(Function(p) p.Reference <> ignorePlayerReference AndAlso (p.State.Status And status) <> 0 AndAlso
                                                         p.State.MediaItem IsNot Nothing AndAlso p.State.MediaItem.MediaId = mediaId)
    End Function

    ''' <summary>
    ''' How many players are in one of the given states.
    ''' </summary>
    Public Function GetAvailablePlayerCount(status As MediaPlayerState.StatusEnum) As Integer
        Return Players.Values.Where(Function(p) (p.State.Status And status) <> 0).Count()
    End Function

    ''' <summary>
    ''' The reference of GetPlayerByMediaId's player; 0 when there is none.
    ''' </summary>
    Public Function GetPlayerIndexByMediaId(mediaId As Integer, Optional ignorePlayerReference As Integer = 0, Optional status As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.Cued Or MediaPlayerState.StatusEnum.Running) As Integer
        Return If(GetPlayerByMediaId(mediaId, ignorePlayerReference, status)?.Reference, 0)
    End Function

    ''' <summary>
    ''' The reference of GetAvailablePlayer's player; 0 when there is none.
    ''' </summary>
    Public Function GetAvailablePlayerIndex(contentType As MediaItem.ContentTypesEnum) As Integer
        Return If(GetAvailablePlayer(contentType)?.Reference, 0)
    End Function

    ''' <summary>
    ''' The first empty player; every player plays every content type.
    ''' </summary>
    Public Function GetAvailablePlayer(contentType As MediaItem.ContentTypesEnum) As MediaPlayerBase
        Return Players.Values.OrderBy(Function(p) p.Reference).FirstOrDefault(Function(p) p.State.Status = MediaPlayerState.StatusEnum.Idle)
    End Function

End Class

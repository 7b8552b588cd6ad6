Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' An active item that plays a media item on one of the engine's players. The service host
''' sends the current one (PlayoutSvcHost).
''' </summary>
<DataContract>
Public Class QaeMediaItem
    Inherits QaeBaseItem

    Public Sub New(logItem As LogItem, mediaItem As MediaItem)
        MyBase.New(logItem)
        _MediaItem = mediaItem
    End Sub

    <DataMember> Private _MediaItem As MediaItem
    Public ReadOnly Property MediaItem As MediaItem
        Get
            Return _MediaItem
        End Get
    End Property

    Private WithEvents _Player As MediaPlayerBase
    ''' <summary>
    ''' The player the item is cued or playing on; Nothing until it is cued.
    ''' </summary>
    Public Property Player As MediaPlayerBase
        Get
            Return _Player
        End Get
        Set(value As MediaPlayerBase)
            _Player = value
        End Set
    End Property

    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return _Player IsNot Nothing AndAlso _Player.State.IsPlaying
        End Get
    End Property

    ''' <summary>
    ''' The time left to play on its player, as the player last reported it; zero until it is cued.
    ''' </summary>
    Public ReadOnly Property RemainingTimeActual As TimeSpan
        Get
            Return If(_Player?.State.RemainingTimeActual, TimeSpan.Zero)
        End Get
    End Property

    Public Overrides ReadOnly Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        Get
            Return If(_Player?.State.CurrentSection, MediaPlayerState.CurrentSectionEnum.None)
        End Get
    End Property

    Public Overrides ReadOnly Property IsPausable As Boolean
        Get
            Return _Player IsNot Nothing AndAlso (_Player.State.Status And MediaPlayerState.StatusEnum.Running) <> 0
        End Get
    End Property

    Public Overrides Function TogglePlayPause() As Boolean
        Return IsPausable AndAlso _Player.PlayPause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode)
    End Function

    Private Sub _Player_PositionChangedEvent(sender As MediaPlayerBase, state As MediaPlayerState) Handles _Player.PositionChangedEvent
        RaiseStateChange(New StateChangePositionEventArgs(state))
    End Sub

    Public Overrides Function ToString() As String
        Return $"{LogItem.Reference} {MediaItem.MediaId} {MediaItem.ItemTitle}"
    End Function

End Class

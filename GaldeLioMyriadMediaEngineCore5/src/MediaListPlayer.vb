Imports System.Collections.Specialized
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' Plays a MediaList (the playout program's pad) on the first empty player of MediaPlayers, and
''' tells its owner when the list changes.
''' </summary>
Public Class MediaListPlayer

    Public Enum CloseItemLevelEnum
        ''' <summary>
        ''' The whole list stops: its player is closed.
        ''' </summary>
        All = 0
    End Enum

    Public Event MediaListChangedEvent(sender As MediaListPlayer, e As NotifyCollectionChangedEventArgs)

    ''' <summary>
    ''' The players the list is played on.
    ''' </summary>
    Public Property MediaPlayers As MediaPlayers

    ''' <summary>
    ''' Whether the list's plays go into the engine's play logs (on players of this computer).
    ''' </summary>
    Public Property RaisePlayLogEvents As Boolean = True

    Private _Player As MediaPlayerBase

    Private _MediaList As MediaList
    Public Property MediaList As MediaList
        Get
            Return _MediaList
        End Get
        Set(value As MediaList)
            If _MediaList IsNot Nothing Then RemoveHandler _MediaList.Items.CollectionChanged, AddressOf ListItemsChanged
            _MediaList = value
            If _MediaList IsNot Nothing Then AddHandler _MediaList.Items.CollectionChanged, AddressOf ListItemsChanged
        End Set
    End Property

    Public ReadOnly Property IsListRunning As Boolean
        Get
            Return _Player IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Plays the list from its first entry on the first empty player; False when there is none.
    ''' </summary>
    Public Function PlayList(actionSource As PlayerEventArgs.ActionSourceEnum) As Boolean
        ___BRDebug.EnterMethod2(MediaEngCoreShared.DebugMode, $"{_MediaList?.FullCount} entries")
        If _Player IsNot Nothing OrElse _MediaList Is Nothing OrElse MediaPlayers Is Nothing Then
            ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "running or no list")
            Return False
        End If
        Dim player = MediaPlayers.GetAvailablePlayer(MediaItem.ContentTypesEnum.Audio)
        If player Is Nothing Then
            ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "no empty player")
            Return False
        End If
        _Player = player
        AddHandler player.ActionEvent, AddressOf PlayerAction
        If TypeOf player Is MediaPlayerLocal Then DirectCast(player, MediaPlayerLocal).LogPlays = RaisePlayLogEvents
        Dim params As New MediaPlayerBase.ItemParams With {.ActionSource = actionSource}
        If player.CueList(New MediaList(_MediaList, _MediaList.ObserveItemChanges), params) AndAlso player.Play(actionSource) Then
            ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, $"on player {player.Reference}")
            Return True
        End If
        ReleasePlayer()
        ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, "failed")
        Return False
    End Function

    ''' <summary>
    ''' Stops the list: closes its player.
    ''' </summary>
    Public Function StopList(level As CloseItemLevelEnum, actionSource As PlayerEventArgs.ActionSourceEnum) As Boolean
        Dim player = _Player
        If player Is Nothing Then Return False
        Return player.Close(actionSource)
    End Function

    Private Sub PlayerAction(sender As MediaPlayerBase, e As PlayerEventArgs)
        If e.Action = PlayerEventArgs.ActionEnum.Closed Then ReleasePlayer()
    End Sub

    Private Sub ReleasePlayer()
        Dim player = _Player
        If player Is Nothing Then Return
        RemoveHandler player.ActionEvent, AddressOf PlayerAction
        If TypeOf player Is MediaPlayerLocal Then DirectCast(player, MediaPlayerLocal).LogPlays = True
        _Player = Nothing
    End Sub

    Private Sub ListItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent MediaListChangedEvent(Me, e)
    End Sub

End Class

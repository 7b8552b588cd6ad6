Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' An item of the engine's active items: a log item, and the player it is cued or playing on.
''' </summary>
<DataContract>
Public MustInherit Class QaeBaseItem

#Region "events"

    Public Class StateChangeEventArgs
        Inherits EventArgs

        Public Enum ChangeTypeEnum
            CurrentPosition = 0
            [Error]
            Warning
            [Stop]
            Pause
            Play
        End Enum

        Public Sub New(changeType As ChangeTypeEnum)
            Me.ChangeType = changeType
        End Sub

        Public ReadOnly Property ChangeType As ChangeTypeEnum
    End Class

    ''' <summary>
    ''' A position change, with the player's times.
    ''' </summary>
    Public Class StateChangePositionEventArgs
        Inherits StateChangeEventArgs

        Public Sub New(state As MediaPlayerState)
            MyBase.New(ChangeTypeEnum.CurrentPosition)
            PlayedTimeActual = state.PlayedTimeActual
            RemainingTimeActual = state.RemainingTimeActual
            ReminingTimeToNext = state.RemainingTimeActual
            CurrentSection = state.CurrentSection
            PercentPlayedActual = state.OverallPercentPlayedActual
        End Sub

        Public ReadOnly Property PlayedTimeActual As TimeSpan
        Public ReadOnly Property ReminingTimeToNext As TimeSpan
        Public ReadOnly Property RemainingTimeActual As TimeSpan
        Public ReadOnly Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        Public ReadOnly Property PercentPlayedActual As Double
        Public Property WarningSeconds As Integer
    End Class

    Public Event StateChangeEvent(sender As QaeBaseItem, e As StateChangeEventArgs)

    Protected Sub RaiseStateChange(e As StateChangeEventArgs)
        RaiseEvent StateChangeEvent(Me, e)
    End Sub

#End Region

    Protected Sub New(logItem As LogItem)
        _LogItem = logItem
    End Sub

    <DataMember> Private _LogItem As LogItem
    Public ReadOnly Property LogItem As LogItem
        Get
            Return _LogItem
        End Get
    End Property

    ''' <summary>
    ''' The item that plays with this one (a voice link over its end); Nothing when none.
    ''' </summary>
    Public Property SecondaryQaeItem As QaeBaseItem

    ''' <summary>
    ''' The item chains to the next by a chain type of its own (ChainType): it is a log item's.
    ''' </summary>
    Public Overridable ReadOnly Property HasChainType As Boolean
        Get
            Return _LogItem IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' How the item leads into the next one, as last set through the engine
    ''' (QnxtAudioEngine.ChangeItemChainTypeAsync); None until then, as the log's reads leave it out.
    ''' </summary>
    <DataMember> Public Property ChainType As LogItemChainTypeEnum

    ''' <summary>
    ''' The item has played to its end, or was stopped or dumped.
    ''' </summary>
    <DataMember> Public Property IsCompleted As Boolean

    Public MustOverride ReadOnly Property CurrentSection As MediaPlayerState.CurrentSectionEnum

    ''' <summary>
    ''' The item has started (it plays or is paused), so TogglePlayPause can pause or resume it.
    ''' </summary>
    Public MustOverride ReadOnly Property IsPausable As Boolean

    ''' <summary>
    ''' Pauses the item when it plays, plays it on when paused. False when it isn't pausable or
    ''' its player refuses.
    ''' </summary>
    Public MustOverride Function TogglePlayPause() As Boolean

    ''' <summary>
    ''' The item's place in the engine's active items; -1 when it is not there.
    ''' </summary>
    Public Function GetIndex(qae As QnxtAudioEngine) As Integer
        Return qae.ActiveItems.QaeItems.IndexOf(Me)
    End Function

End Class

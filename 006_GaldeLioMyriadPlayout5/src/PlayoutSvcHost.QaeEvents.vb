Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService

Partial Public Class PlayoutSvcHost

    ''' <summary>
    ''' The QAE state last sent to subscribers as an event.
    ''' </summary>
    Private _QaeCurrentItemParams As IPlayoutSvcCallback.QaeCallbackParams

    ''' <summary>
    ''' The played time of the QAE's current item on its player; zero when none is on a player.
    ''' </summary>
    Private Function GetCurrentQaePosition() As TimeSpan
        Dim player As MediaPlayerBase = TryCast(_Qae?.CurrentItem, QaeMediaItem)?.Player
        Return If(player Is Nothing, TimeSpan.Zero, player.State.PlayedTimeActual)
    End Function

    ''' <summary>
    ''' Tells the subscribers that asked for QAE events of a change of state (play, pause, stop,
    ''' warning): the QAE's current item and its index, the QAE's mode and the position.
    ''' </summary>
    Private Sub SendQaeEventToSubscribers(changeType As QaeBaseItem.StateChangeEventArgs.ChangeTypeEnum)
        Dim qae As QnxtAudioEngine = _Qae
        If qae Is Nothing Then Return
        Dim currentItem As QaeBaseItem = qae.CurrentItem
        Dim params As New IPlayoutSvcCallback.QaeCallbackParams With {
            .ItemReference = If(currentItem?.LogItem Is Nothing, "NoItemsLoaded", CStr(currentItem.LogItem.Reference)),
            .QaeIndex = If(currentItem Is Nothing, 0, currentItem.GetIndex(qae)),
            .QaeMode = CInt(qae.GetState()),
            .QaePosition = GetCurrentQaePosition()}
        _QaeCurrentItemParams = params
        TriggerHistoryItemEvent($"Sending QAE event {changeType}", MediaEngCoreShared.LoggingLevelEnum.Verbose)
        SendEventCallbackToSubscribersInternal(params)
    End Sub

    ''' <summary>
    ''' Sets a part of Windows' WCF that Mono's lacks (metadata policy, reliable session); under Mono it is left out.
    ''' </summary>
    Private Shared Sub WhereWcfHasIt(part As Action)
        Try
            part()
        Catch ex As MissingMethodException
        End Try
    End Sub

End Class

Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' The Qnxt Audio Engine: plays a station's log automatically through the media engine. It
''' takes the log's items into its active items, cues the next ones on free players, plays the
''' next when the one playing ends (or on Go) and tells of positions, items and modes.
''' </summary>
Public Class QnxtAudioEngine
    Inherits QaeBase

#Region "types and events"

    Public Enum QaeGoReasonEnum
        User = 0
        LegacyCommand
        Command
        BoothController
        Hardware_GO_line
    End Enum

    ''' <summary>
    ''' The current item's position, as CurrentItemPositionChanged tells it.
    ''' </summary>
    <DataContract>
    Public Class QaeItemPositionUpdate
        Inherits EventArgs

        Public Sub New()
        End Sub

        Public Sub New(played As TimeSpan, remainingToNext As TimeSpan, remaining As TimeSpan, section As MediaPlayerState.CurrentSectionEnum, percentPlayed As Double, warningSeconds As Integer)
            PlayedTs = played
            RemainingToNextTs = remainingToNext
            RemainingTs = remaining
            CurrentSection = section
            Me.PercentPlayed = percentPlayed
            Me.WarningSeconds = warningSeconds
        End Sub

        <DataMember> Public Property PlayedTs As TimeSpan
        <DataMember> Public Property RemainingToNextTs As TimeSpan
        <DataMember> Public Property RemainingTs As TimeSpan
        <DataMember> Public Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        <DataMember> Public Property PercentPlayed As Double
        <DataMember> Public Property WarningSeconds As Integer
    End Class

    Public Class ModeChangedEventArgs
        Inherits EventArgs

        Public Sub New(newMode As DbCoreShared.QaeModeEnum, reason As ChangeModeReasonEnum)
            Me.NewMode = newMode
            Me.Reason = reason
        End Sub

        Public ReadOnly Property NewMode As DbCoreShared.QaeModeEnum
        Public ReadOnly Property Reason As ChangeModeReasonEnum
    End Class

    Public Event CurrentItemPositionChanged(sender As QaeBaseItem, e As QaeItemPositionUpdate)
    Public Event ActiveItemLogItemUpdatedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Event ActiveItemPromotedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Event ItemCompletedEvent(sender As QnxtAudioEngine, e As QaeItemEventArgs)
    Public Event ModeChangedEvent(sender As QnxtAudioEngine, e As ModeChangedEventArgs)

#End Region

    ''' <summary>
    ''' How many items ahead of the one playing are kept cued on players.
    ''' </summary>
    Private Const NumberItemsToCue As Integer = 2

    Private ReadOnly _MyriadDatabase As MyriadDatabase
    Private WithEvents _MediaEngine As MediaEngine
    Private ReadOnly _Ocp As MyriadNetConnectionBase
    Private ReadOnly _Network As MyriadNetworkBase
    Private ReadOnly _HardwareManager As Hardware.HardwareManager
    Private ReadOnly _Processor As Commands.ProcessorBase
    Private WithEvents _ActiveItems As New QaeItems
    Private WithEvents _Log As MyriadLog
    Private Shared ReadOnly _Metrics As New Metrics
    Private ReadOnly _Lock As New Object

    ''' <summary>
    ''' A training station's engine has no OCP or network link, hardware manager or command
    ''' processor (Nothing).
    ''' </summary>
    Public Sub New(myriadDatabase As MyriadDatabase, mediaEngine As MediaEngine, ocp As MyriadNetConnectionBase, network As MyriadNetworkBase, hardwareManager As Hardware.HardwareManager, processor As Commands.ProcessorBase)
        _MyriadDatabase = myriadDatabase
        _MediaEngine = mediaEngine
        _Ocp = ocp
        _Network = network
        _HardwareManager = hardwareManager
        _Processor = processor
        GoCommand = New Prism.Commands.DelegateCommand(Of QaeGoReasonEnum)(Sub(reason) GoPressed(reason))
        ToggleModeCommand = New Prism.Commands.DelegateCommand(Sub() ToggleMode())
        PreCueCommand = New Prism.Commands.DelegateCommand(Sub() CheckEnoughMediaItemsFullyCued(False))
        ToggleItemChainTypeCommand = New Prism.Commands.DelegateCommand(Of QaeBaseItem)(Sub(item) ToggleItemChainTypeAsync(item))
        ToggleCurrentItemChainTypeCommand = New Prism.Commands.DelegateCommand(Sub()
                                                                                   If CurrentItem IsNot Nothing Then ToggleItemChainTypeAsync(CurrentItem)
                                                                               End Sub)
        ChangeModeCommand = New Prism.Commands.DelegateCommand(Of DbCoreShared.QaeModeEnum)(Sub(mode) ChangeModeAsync(LastHighlightedLogItemSequence, mode, ChangeModeReasonEnum.User, False, False, True))
        DumpItemCommand = New Prism.Commands.DelegateCommand(Of QaeBaseItem)(Sub(item) If item IsNot Nothing Then DumpItemAsync(item.GetIndex(Me), DumpTypeEnum.Standalone, True))
        RecalculateTimingCommand = New Prism.Commands.DelegateCommand(Sub() RecalculateTiming(), Function() QaeState.IsRunning)
    End Sub

#Region "properties"

    Public Property StationId As Integer
    Public Property AppCallback As Object
    Public Property PlayoutSettings As PlayoutSettingsCore
    Public Property SharedSettings As SharedSettings

    ''' <summary>
    ''' Shared with the station's log (ILog.QaeState) while the engine runs it.
    ''' </summary>
    Public ReadOnly Property QaeState As New QaeStateInfo

    Public ReadOnly Property ActiveItems As QaeItems
        Get
            Return _ActiveItems
        End Get
    End Property

    ''' <summary>
    ''' The log item the log view last highlighted; where a mode change by command starts.
    ''' </summary>
    Public Property LastHighlightedLogItemSequence As LogItemSequence

    ''' <summary>
    ''' The station's on-air control (its log's); Nothing while the log isn't open.
    ''' </summary>
    Public ReadOnly Property OnAirControl As OnAirControl
        Get
            Return FullLog?.OnAirControl
        End Get
    End Property

    Public ReadOnly Property FullLog As MyriadLog
        Get
            Return TryCast(_MyriadDatabase.GetSharedPlayoutLog(StationId, True), MyriadLog)
        End Get
    End Property

    ''' <summary>
    ''' The first active item: the one playing, or the next to play; Nothing when none.
    ''' </summary>
    Public ReadOnly Property CurrentItem As QaeBaseItem
        Get
            Return _ActiveItems.GetAllItems().FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' The engine's mode (QaeState.Mode).
    ''' </summary>
    Public Function GetState() As DbCoreShared.QaeModeEnum
        Return QaeState.Mode
    End Function

    ''' <summary>
    ''' Records the engine's mode and its active items in the metrics, each item's title too
    ''' when includeItems.
    ''' </summary>
    Public Sub SendMetrics(includeItems As Boolean, properties As Dictionary(Of String, String))
        Dim props = If(properties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(properties))
        props("qaeMode") = QaeState.Mode.ToString()
        Dim items = _ActiveItems.GetAllItems().ToList()
        If includeItems Then
            For i = 0 To items.Count - 1
                props($"item{i + 1}") = items(i).LogItem?.ItemTitle
            Next
        End If
        _Metrics.TrackEvent("Qae.Statistics", props, New Dictionary(Of String, Double) From {{"activeItems", items.Count}})
    End Sub

#End Region

#Region "modes"

    Public Function ChangeModeAsync(p As ChangeModeParams) As Task(Of Boolean)
        Return ChangeModeAsync(p.StartSequence, p.NewMode, p.Reason, p.PromptStartAfterCurrent, p.ForceTakeOnAirControl, p.SilentMode)
    End Function

    Public Function ChangeModeAsync(startSequence As LogItemSequence, newMode As DbCoreShared.QaeModeEnum, reason As ChangeModeReasonEnum, promptStartAfterCurrent As Boolean, forceTakeOnAirControl As Boolean, silentMode As Boolean) As Task(Of Boolean)
        Return Task.Run(Function() ChangeMode(startSequence, newMode, reason, promptStartAfterCurrent, forceTakeOnAirControl, silentMode))
    End Function

    ''' <summary>
    ''' Changes mode. Leaving Standby takes the log's items from startSequence (an empty one:
    ''' the first item at or after now) and cues the first; Standby drops the items not playing.
    ''' False when the log has no item to play from there.
    ''' </summary>
    Public Function ChangeMode(startSequence As LogItemSequence, newMode As DbCoreShared.QaeModeEnum, reason As ChangeModeReasonEnum, promptStartAfterCurrent As Boolean, forceTakeOnAirControl As Boolean, silentMode As Boolean) As Boolean
        EnterMethod2(DebugMode.Normal, $"{newMode} from {startSequence.Value} ({reason})")
        SyncLock _Lock
            If newMode = DbCoreShared.QaeModeEnum.Standby Then
                For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Where(Function(i) Not i.IsPlaying)
                    DropItem(item)
                Next
            ElseIf QaeState.Mode = DbCoreShared.QaeModeEnum.Standby Then
                Dim log As MyriadLog = FullLog
                _Log = log
                If startSequence.Value = 0 AndAlso log IsNot Nothing Then startSequence = log.ReadFirstItemSequenceAfterTime(Date.UtcNow)
                If log Is Nothing OrElse startSequence.Value = 0 OrElse LoadItems(log, startSequence) = 0 Then
                    ExitMethod2(DebugMode.Normal, "nothing to play")
                    Return False
                End If
            End If
            SetMode(newMode, reason)
            CheckEnoughMediaItemsFullyCued(silentMode)
        End SyncLock
        ExitMethod2(DebugMode.Normal)
        Return True
    End Function

    ''' <summary>
    ''' ChangeModeAsync to the mode given as the parameter, from the log item last highlighted,
    ''' silently (for keys and hardware lines).
    ''' </summary>
    Public ReadOnly Property ChangeModeCommand As Prism.Commands.DelegateCommand(Of DbCoreShared.QaeModeEnum)

    Public Function ChangeToStandbyMode(reason As ChangeModeReasonEnum, silentMode As Boolean) As Boolean
        Return ChangeMode(New LogItemSequence, DbCoreShared.QaeModeEnum.Standby, reason, False, False, silentMode)
    End Function

    ''' <summary>
    ''' ToggleMode, for the pause key or a button.
    ''' </summary>
    Public ReadOnly Property ToggleModeCommand As Prism.Commands.DelegateCommand

    ''' <summary>
    ''' Auto becomes PauseWaiting (a pause at the end of the item playing); Go, Pause and
    ''' PauseWaiting become Auto. Standby stays. False when in Standby.
    ''' </summary>
    Public Function ToggleMode() As Boolean
        Select Case QaeState.Mode
            Case DbCoreShared.QaeModeEnum.Standby
                Return False
            Case DbCoreShared.QaeModeEnum.Auto
                Return ChangeMode(New LogItemSequence, DbCoreShared.QaeModeEnum.PauseWaiting, ChangeModeReasonEnum.User, False, False, True)
            Case Else
                Return ChangeMode(New LogItemSequence, DbCoreShared.QaeModeEnum.Auto, ChangeModeReasonEnum.User, False, False, True)
        End Select
    End Function

    Private Sub SetMode(newMode As DbCoreShared.QaeModeEnum, reason As ChangeModeReasonEnum)
        If QaeState.Mode = newMode Then Return
        QaeState.Mode = newMode
        QaeState.IsRunning = newMode <> DbCoreShared.QaeModeEnum.Standby
        RaiseEvent ModeChangedEvent(Me, New ModeChangedEventArgs(newMode, reason))
    End Sub

    ''' <summary>
    ''' Stops the engine for good: every item's player is closed and the engine let go.
    ''' </summary>
    Public Sub TerminateQae()
        EnterMethod2(DebugMode.Normal)
        SyncLock _Lock
            SetMode(DbCoreShared.QaeModeEnum.Standby, ChangeModeReasonEnum.ApplicationExiting)
            For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)()
                DropItem(item)
            Next
            _MediaEngine = Nothing
        End SyncLock
        ExitMethod2(DebugMode.Normal)
    End Sub

#End Region

#Region "chain types"

    ''' <summary>
    ''' ToggleItemChainTypeAsync for the item given as the parameter.
    ''' </summary>
    Public ReadOnly Property ToggleItemChainTypeCommand As Prism.Commands.DelegateCommand(Of QaeBaseItem)

    ''' <summary>
    ''' ToggleItemChainTypeAsync for the current item, when there is one.
    ''' </summary>
    Public ReadOnly Property ToggleCurrentItemChainTypeCommand As Prism.Commands.DelegateCommand

    ''' <summary>
    ''' Sets how the item leads into the next one, in the log; the item takes it, and
    ''' ActiveItemLogItemUpdatedEvent tells, when the log tells of the change. False when the item
    ''' has no log item or the log can't be written.
    ''' </summary>
    Public Function ChangeItemChainTypeAsync(item As QaeBaseItem, chainType As LogItemChainTypeEnum) As Task(Of Boolean)
        EnterMethod2(DebugMode.Normal, $"{item?.LogItem?.Reference}: {chainType}")
        Dim log As MyriadLog = If(_Log, FullLog)
        If item?.LogItem Is Nothing OrElse log Is Nothing Then
            ExitMethod2(DebugMode.Normal, "no log item")
            Return Task.FromResult(False)
        End If
        ExitMethod2(DebugMode.Normal)
        Return log.SetItemChainTypeAsync(item.LogItem.ItemSequence, chainType, True)
    End Function

    ''' <summary>
    ''' Chains the item to its outro (ChainToOutroSelect) when it has no chain type, else takes
    ''' its chain type off (None).
    ''' </summary>
    Public Function ToggleItemChainTypeAsync(item As QaeBaseItem) As Task(Of Boolean)
        If item Is Nothing Then Return Task.FromResult(False)
        Return ChangeItemChainTypeAsync(item, If(item.ChainType = LogItemChainTypeEnum.None, LogItemChainTypeEnum.ChainToOutroSelect, LogItemChainTypeEnum.None))
    End Function

#End Region

#Region "playing"

    ''' <summary>
    ''' GoPressed for a key or button, with the reason as the parameter.
    ''' </summary>
    Public ReadOnly Property GoCommand As Prism.Commands.DelegateCommand(Of QaeGoReasonEnum)

    ''' <summary>
    ''' Plays the next item; the one playing is stopped. False when the engine is in Standby or
    ''' has nothing to play.
    ''' </summary>
    Public Function GoPressed(reason As QaeGoReasonEnum) As Boolean
        EnterMethod2(DebugMode.Normal, reason.ToString())
        Dim result As Boolean
        SyncLock _Lock
            If QaeState.IsRunning Then
                For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Where(Function(i) i.IsPlaying)
                    CompleteItem(item)
                    item.Player.Close(PlayerEventArgs.ActionSourceEnum.ApplicationCode)
                    item.Player = Nothing
                Next
                If QaeState.Mode <> DbCoreShared.QaeModeEnum.Auto Then SetMode(DbCoreShared.QaeModeEnum.Go, ChangeModeReasonEnum.User)
                result = PlayNextItem()
            End If
        End SyncLock
        ExitMethod2(DebugMode.Normal, result.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Keeps the next items cued on free players; items whose media can't be cued stay uncued.
    ''' </summary>
    Public Sub CheckEnoughMediaItemsFullyCued(silentMode As Boolean)
        SyncLock _Lock
            If _MediaEngine Is Nothing Then Return
            For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Take(NumberItemsToCue + 1)
                If item.Player IsNot Nothing Then Continue For
                Dim player As MediaPlayerBase = _MediaEngine.MediaPlayers.GetAvailablePlayer(item.MediaItem.ContentType)
                If player Is Nothing Then Return
                If player.CueItem(item.MediaItem, New MediaPlayerBase.ItemParams With {.ActionSource = PlayerEventArgs.ActionSourceEnum.ApplicationCode}) Then
                    player.LogReference = item.LogItem.Reference
                    item.Player = player
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the active item at the index out, stopping it if it plays, and cues the next ones.
    ''' False when there is no item there. A standalone dump leaves its secondary item in.
    ''' </summary>
    Public Function DumpItemAsync(index As Integer, dumpType As DumpTypeEnum, silentMode As Boolean) As Task(Of Boolean)
        Return Task.Run(Function()
                            EnterMethod2(DebugMode.Normal, $"{index} {dumpType}")
                            SyncLock _Lock
                                Dim item = TryCast(_ActiveItems.GetAllItems().ElementAtOrDefault(index), QaeMediaItem)
                                If item Is Nothing Then
                                    ExitMethod2(DebugMode.Normal, "no item")
                                    Return False
                                End If
                                Dim secondary = TryCast(item.SecondaryQaeItem, QaeMediaItem)
                                item.IsCompleted = True
                                DropItem(item)
                                If dumpType = DumpTypeEnum.WithSecondary AndAlso secondary IsNot Nothing Then DropItem(secondary)
                                CheckEnoughMediaItemsFullyCued(silentMode)
                            End SyncLock
                            ExitMethod2(DebugMode.Normal)
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' DumpItemAsync (standalone, silent) for the active item given as the parameter.
    ''' </summary>
    Public ReadOnly Property DumpItemCommand As Prism.Commands.DelegateCommand(Of QaeBaseItem)

    ''' <summary>
    ''' RecalculateTiming; it can run while the engine runs.
    ''' </summary>
    Public ReadOnly Property RecalculateTimingCommand As Prism.Commands.DelegateCommand

    ''' <summary>
    ''' Takes the items not started afresh from the log and the media library (their timings as
    ''' they now are) and cues them again. False when the engine is in Standby, or there is no such
    ''' item or nothing in the log from there.
    ''' </summary>
    Public Function RecalculateTiming() As Boolean
        EnterMethod2(DebugMode.Normal)
        Dim result As Boolean
        SyncLock _Lock
            Dim waiting = _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Where(Function(i) Not i.IsPausable).ToList()
            Dim log As MyriadLog = FullLog
            If QaeState.IsRunning AndAlso waiting.Count > 0 AndAlso log IsNot Nothing Then
                waiting.ForEach(AddressOf DropItem)
                result = LoadItems(log, waiting(0).LogItem.ItemSequence) > 0
                CheckEnoughMediaItemsFullyCued(True)
            End If
        End SyncLock
        ExitMethod2(DebugMode.Normal, result.ToString())
        Return result
    End Function

    ''' <summary>
    ''' Cues the next items on free players (CheckEnoughMediaItemsFullyCued, the operator told
    ''' of failures).
    ''' </summary>
    Public ReadOnly Property PreCueCommand As Prism.Commands.DelegateCommand

    ''' <summary>
    ''' Fades out the items playing over the duration; each completes when its player closes.
    ''' </summary>
    Public Sub FadeAllCompletingItems(duration As TimeSpan)
        EnterMethod2(DebugMode.Normal, duration.ToString())
        SyncLock _Lock
            For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Where(Function(i) i.IsPlaying)
                item.Player.Fade(TimeSpan.Zero, duration, 0, MediaPlayerState.VolumeChangeReasonEnum.Fade)
            Next
        End SyncLock
        ExitMethod2(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Stops the items playing at once; they complete, and nothing more is played.
    ''' </summary>
    Public Sub CloseAllCompletingItems()
        EnterMethod2(DebugMode.Normal)
        SyncLock _Lock
            For Each item In _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().Where(Function(i) i.IsPlaying).ToList()
                Dim player As MediaPlayerBase = item.Player
                item.Player = Nothing
                CompleteItem(item)
                player.Close(PlayerEventArgs.ActionSourceEnum.ApplicationCode)
            Next
        End SyncLock
        ExitMethod2(DebugMode.Normal)
    End Sub

    Private Function PlayNextItem() As Boolean
        Dim nextItem = _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().FirstOrDefault()
        If nextItem Is Nothing Then Return False
        If nextItem.Player Is Nothing Then CheckEnoughMediaItemsFullyCued(True)
        If nextItem.Player Is Nothing OrElse Not nextItem.Player.Play(PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then Return False
        QaeState.CurrentHourDateTimeUtc = nextItem.LogItem.ItemSequence.HourStartDateTimeUtc
        RaiseEvent ActiveItemPromotedEvent(Me, New QaeItemEventArgs(nextItem))
        Return True
    End Function

    ''' <summary>
    ''' Takes the item out of the active items as completed, and tops them up from the log.
    ''' ItemCompletedEvent is raised while the item is still among them.
    ''' </summary>
    Private Sub CompleteItem(item As QaeMediaItem)
        item.IsCompleted = True
        RaiseEvent ItemCompletedEvent(Me, New QaeItemEventArgs(item))
        _ActiveItems.Remove(item)
        Dim last As QaeBaseItem = _ActiveItems.GetAllItems().LastOrDefault()
        If _ActiveItems.ItemsCount <= NumberItemsToCue Then
            Dim log As MyriadLog = FullLog
            Dim after As LogItemSequence = If(last, item).LogItem.ItemSequence
            If log IsNot Nothing Then LoadItems(log, New LogItemSequence(after.Value + 1))
        End If
    End Sub

    Private Sub DropItem(item As QaeMediaItem)
        item.Player?.Close(PlayerEventArgs.ActionSourceEnum.ApplicationCode)
        item.Player = Nothing
        _ActiveItems.Remove(item)
    End Sub

    ''' <summary>
    ''' Adds the log's items with media from fromSequence to the end of the next hour; returns
    ''' how many were added.
    ''' </summary>
    Private Function LoadItems(log As MyriadLog, fromSequence As LogItemSequence) As Integer
        Dim logItems As LogItems = log.ReadItems(fromSequence, MyriadLog.GetSequenceWithLastIndex(fromSequence.HourStartDateTimeUtc.AddHours(1)), LogItem.AdditionalInfoEnum.AdditionalInfoMask, "", True)
        Dim count As Integer
        For Each logItem In If(logItems, New LogItems).Where(Function(i) i.ItemStatus = LogItemStatusEnum.Ok AndAlso i.MediaId <> 0)
            Dim mediaItem As MediaItem = _MyriadDatabase.Media.ReadItem(logItem.MediaId)
            If mediaItem Is Nothing Then Continue For
            _ActiveItems.Add(New QaeMediaItem(logItem, mediaItem))
            count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' An item that ends by itself completes; the next plays unless the engine is to pause,
    ''' which it then does. Handled apart from the player's thread.
    ''' </summary>
    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As PlayerEventArgs) Handles _MediaEngine.ActionEvent
        If e.Action <> PlayerEventArgs.ActionEnum.Closed OrElse e.ActionSource <> PlayerEventArgs.ActionSourceEnum.Playback Then Return
        Task.Run(Sub()
                     SyncLock _Lock
                         Dim item = _ActiveItems.GetAllItems().OfType(Of QaeMediaItem)().FirstOrDefault(Function(i) i.Player Is player)
                         If item Is Nothing Then Return
                         item.Player = Nothing
                         CompleteItem(item)
                         Select Case QaeState.Mode
                             Case DbCoreShared.QaeModeEnum.Auto, DbCoreShared.QaeModeEnum.Go
                                 PlayNextItem()
                             Case DbCoreShared.QaeModeEnum.PauseWaiting
                                 SetMode(DbCoreShared.QaeModeEnum.Pause, ChangeModeReasonEnum.User)
                         End Select
                         CheckEnoughMediaItemsFullyCued(True)
                     End SyncLock
                 End Sub)
    End Sub

    Private Sub _Log_ItemChangedEvent(sender As ILog, reference As Long, changeType As ILog.ItemChangeTypeEnum, newValue As Object) Handles _Log.ItemChangedEvent
        If changeType <> ILog.ItemChangeTypeEnum.ChainType Then Return
        For Each item In _ActiveItems.GetAllItems().Where(Function(i) i.LogItem IsNot Nothing AndAlso i.LogItem.Reference = reference)
            item.ChainType = CType(newValue, LogItemChainTypeEnum)
            RaiseEvent ActiveItemLogItemUpdatedEvent(Me, New QaeItemEventArgs(item))
        Next
    End Sub

    Private Sub _ActiveItems_QaeItemStateChangeEvent(sender As QaeBaseItem, e As QaeBaseItem.StateChangeEventArgs) Handles _ActiveItems.QaeItemStateChangeEvent
        Dim position = TryCast(e, QaeBaseItem.StateChangePositionEventArgs)
        If position Is Nothing OrElse sender IsNot CurrentItem Then Return
        RaiseEvent CurrentItemPositionChanged(sender, New QaeItemPositionUpdate(position.PlayedTimeActual, position.ReminingTimeToNext, position.RemainingTimeActual,
                                                                               position.CurrentSection, position.PercentPlayedActual, position.WarningSeconds))
    End Sub

#End Region

End Class

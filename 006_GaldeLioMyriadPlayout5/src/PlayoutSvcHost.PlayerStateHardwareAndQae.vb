' Implements the player, hardware-line and QAE operations that the playout service host exposes to
' remote callers, sharing one body between the duplex and simple service contracts. Each entry
' point records a metrics event and logs entry and exit with EnterMethod2/ExitMethod2. It then
' checks that the shared database, media engine, hardware manager or Qae object it needs exists
' and delegates the work to that object. Missing state, an out-of-range index or a refused
' operation is reported to the caller as a WebFaultException carrying ErrorData with HTTP 409
' Conflict. Player numbers are 1-based, while device and QAE item indices are 0-based.
Imports System.ComponentModel
Imports System.Net
Imports System.ServiceModel.Web
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState
Imports GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Hardware
Imports GaldeLio.MyriadPlayoutCore5.QnxtAudioEngine
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports DebugMode = GaldeLio.Common5.DebugMode
Imports MediaItem = GaldeLio.MyriadMediaEngineCore5.MediaItem

Partial Public Class PlayoutSvcHost
  Implements INotifyPropertyChanged
  Implements IPlayoutDuplexSvc, IPlayoutSimpleSvc

#Region " IPlayoutSimpleSvc "


  ''' <summary>
  ''' Cues a media item and returns the number of the player that took it. A positive player cues
  ''' onto that exact player. Zero or a negative value lets the quick-cue routine choose the player.
  ''' The database and the media engine are both required on either path, and they are checked in
  ''' that order.
  ''' </summary>
  Public Function PlayersCueMedia(ByVal player As Integer, ByVal mediaId As Integer) As Integer Implements IPlayoutDuplexSvc.PlayersCueMedia, IPlayoutSimpleSvc.PlayersCueMedia
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"player:{player}, mediaId: {mediaId}")

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("PlayersCueMedia")

    If _MyriadDatabase Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No database")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
    End If
    If _MediaEngine Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No media engine")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), HttpStatusCode.Conflict)
    End If
    Dim wMedia = _MyriadDatabase.Media.ReadItem(mediaId, MediaItem.AdditionalInfoEnum.None, False, True)
    ' A media id that the database cannot resolve faults here, before any player is touched.
    If wMedia Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No media Item found ")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid mediaItem"), HttpStatusCode.Conflict)
    End If
    ' An explicit player is checked against 1 and NumberPlayers. For example, with 4 players a
    ' request for player 3 cues onto player 3 and returns 3, while a request for 5 faults as not a
    ' valid player.
    If player > 0 Then
      With _MediaEngine
        If Not IsInRange(player, 1, .MediaPlayers.NumberPlayers) Then
          ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
          Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), HttpStatusCode.Conflict)
        End If
        ' CueItem returning False means the player refused the item. The item params record the
        ' action as user-initiated from remote control.
        If Not .MediaPlayers.Players(player).CueItem(wMedia, New MediaPlayerBase.ItemParams(PlayerEventArgs.ActionSourceEnum.User, PlayMediaSourceEnum.RemoteControl)) Then
          ExitMethod2(DebugMode.Normal, $"failed to Cue")
          Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to Cue"), HttpStatusCode.Conflict)
        End If
      End With
      ExitMethod2(DebugMode.Normal, $"returning player " & player.ToString)
      Return player
    End If
    ' The destination type is given as Unknown, so QuickCueMediaItem picks the player itself. A
    ' Nothing result means no player accepted the item.
    Dim wPlayerBase = PlayoutCoreShared.QuickCueMediaItem(mediaItem:=wMedia,
                                                          forcePlay:=QuickPlayMediaModeEnum.Normal,
                                                          playMediaSource:=PlayMediaSourceEnum.RemoteControl,
                                                          destinationPlayer:=PlayerOrderSettings.ItemTypesEnum.Unknown,
                                                          owner:=_MediaEngine,
                                                          myriadDatabase:=_MyriadDatabase,
                                                          refreshDisplay:=True)
    If wPlayerBase Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"failed to Cue")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to Cue"), HttpStatusCode.Conflict)
    End If
    ExitMethod2(DebugMode.Normal, $"returning player " & wPlayerBase.Reference.ToString)
    ' The chosen player's Reference is returned so the caller learns which player the quick-cue
    ' routine used.
    Return wPlayerBase.Reference


  End Function
  ''' <summary>
  ''' Returns a summary snapshot of one 1-based player, filled in by ReadFromPlayer. Any exception
  ''' while reading is passed to ReportError and then rethrown as a fault that includes the
  ''' exception message.
  ''' </summary>
  Public Function PlayersGetPlayerState(ByVal player As Integer) As MediaPlayerSummaryState Implements IPlayoutDuplexSvc.PlayersGetPlayerState, IPlayoutSimpleSvc.PlayersGetPlayerState
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"player:{player}")

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("PlayersGetPlayerState")

    If _MediaEngine Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No media engine")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), HttpStatusCode.Conflict)
    End If
    With _MediaEngine.MediaPlayers
      If Not IsInRange(player, 1, .NumberPlayers) Then
        ExitMethod2(DebugMode.Normal, $"not a valid Media Player ")
        Throw New WebFaultException(Of ErrorData)(New ErrorData("not a valid Player"), HttpStatusCode.Conflict)
      End If
      Try
        Dim wResult = New MediaPlayerSummaryState
        wResult.ReadFromPlayer(.Players(player))
        ExitMethod2(DebugMode.Normal, $"")
        Return wResult
      Catch ex As Exception
        ReportError($"failed to get Player State", ex, True)
        ExitMethod2(DebugMode.Normal, $"failed")
        Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to get Player State ", ex.Message), HttpStatusCode.Conflict)
      End Try
    End With

  End Function

  ''' <summary>
  ''' Builds snapshots for players 1 through NumberPlayers in order, so list element 0 describes
  ''' player 1. One failing player aborts the whole call with a fault, and no partial list is
  ''' returned. With zero players the loop does not run and an empty list is returned.
  ''' </summary>
  Public Function PlayersGetPlayersState() As List(Of MediaPlayerSummaryState) Implements IPlayoutDuplexSvc.PlayersGetPlayersState, IPlayoutSimpleSvc.PlayersGetPlayersState
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl)

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("PlayersGetPlayersState")

    If _MediaEngine Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No media engine")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no media engine"), HttpStatusCode.Conflict)
    End If
    Dim wResults As New List(Of MediaPlayerSummaryState)
    With _MediaEngine.MediaPlayers
      For wIndex = 1 To .NumberPlayers
        Try
          Dim wResult = New MediaPlayerSummaryState
          wResult.ReadFromPlayer(.Players(wIndex))
          wResults.Add(wResult)
        Catch ex As Exception
          ReportError($"failed to get Player State", ex, True)
          ExitMethod2(DebugMode.Normal, $"failed")
          Throw New WebFaultException(Of ErrorData)(New ErrorData("failed to get Player State ", ex.Message), HttpStatusCode.Conflict)
        End Try
      Next
    End With
    ExitMethod2(DebugMode.Normal)
    Return wResults

  End Function

  ''' <summary>
  ''' Holds the read logic shared by both HardwareReadLine contract methods. It records no metrics
  ''' itself, because each caller tracks its own event name. deviceIndex is a 0-based index into
  ''' DeviceConnections: with 2 connections, 0 and 1 are accepted and 2 faults. lineIndex is not
  ''' checked here and is passed straight to the server connection.
  ''' </summary>
  Private Function HardwareReadLineInternal(deviceIndex As Integer, lineIndex As Integer) As HardwareLineStateEnum
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"deviceIndex: {deviceIndex}, lineIndex: {lineIndex}")

    If My.Application.HardwareManager Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No hardware manager")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no HardwareManager"), HttpStatusCode.Conflict)
    End If
    With My.Application.HardwareManager
      If deviceIndex < 0 Or deviceIndex >= .DeviceConnections.Count Then
        ' ** DeviceIndex is invalid
        ExitMethod2(DebugMode.Normal, $"invalid deviceIndex")
        Throw New WebFaultException(Of ErrorData)(New ErrorData($"{deviceIndex} is not a valid deviceIndex"), HttpStatusCode.Conflict)
      End If
      Dim wconnection = (.DeviceConnections(deviceIndex))

      ' The line state is requested from the connection's server using the connection's
      ' DeviceReference, not the local deviceIndex.
      Dim wResult = wconnection.ServerConnection.GetLineState(wconnection.DeviceReference, lineIndex)
      ExitMethod2(DebugMode.Normal, $"result: {wResult}")
      Return wResult


    End With
  End Function

  ''' <summary>
  ''' The duplex contract receives the line state as the enum value.
  ''' </summary>
  Private Function IPlayoutDuplexSvc_HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As HardwareLineStateEnum Implements IPlayoutDuplexSvc.HardwareReadLine
    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("HardwareReadLine")
    Return HardwareReadLineInternal(deviceIndex, lineIndex)
  End Function

  ''' <summary>
  ''' The simple contract receives the enum's name as text, and its metrics event uses a separate
  ''' name so the two entry points can be told apart.
  ''' </summary>
  Private Function IPlayoutSimpleSvc_HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As String Implements IPlayoutSimpleSvc.HardwareReadLine
    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("HardwareReadLineAsString")
    Return HardwareReadLineInternal(deviceIndex, lineIndex).ToString
  End Function

  ''' <summary>
  ''' Applies the same 0-based device check as the read path, then asks the server to set the line
  ''' with a one-second timeout. Any return code other than OK becomes False rather than a fault, so
  ''' callers must check the Boolean to detect a failed write.
  ''' </summary>
  Private Function HardwareWriteLine(deviceIndex As Integer, lineIndex As Integer, lineState As HardwareLineStateEnum) As Boolean Implements IPlayoutSvcBase.HardwareWriteLine
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"deviceIndex: {deviceIndex}, lineIndex: {lineIndex}, lineState:{lineState.ToString}")

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("HardwareWriteLine")
    If My.Application.HardwareManager Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No hardware manager")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no HardwareManager"), HttpStatusCode.Conflict)
    End If
    With My.Application.HardwareManager
      If deviceIndex < 0 Or deviceIndex >= .DeviceConnections.Count Then
        ' ** DeviceIndex is invalid
        ExitMethod2(DebugMode.Normal, $"invalid deviceIndex")
        Throw New WebFaultException(Of ErrorData)(New ErrorData($"{deviceIndex} is not a valid deviceIndex"), HttpStatusCode.Conflict)
      End If
      Dim wconnection = (.DeviceConnections(deviceIndex))
      Dim wResult = wconnection.ServerConnection.SetHardwareLine(wconnection.DeviceReference, lineIndex, lineState, TimeSpan.FromSeconds(1))
      ExitMethod2(DebugMode.Normal, $"result: {wResult}")
      Return wResult = HardwareReturnCodeEnum.OK

    End With
  End Function

#End Region

#Region " IQaeSvc "


  ''' <summary>
  ''' Requires an open database, a created Qae and a running Qae, checked in that order. The go is
  ''' attributed to the booth controller, and GoPressed's result is returned unchanged.
  ''' </summary>
  Public Function QaeGo() As Boolean Implements IPlayoutDuplexSvc.QaeGo, IPlayoutSimpleSvc.QaeGo
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl)

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("QaeGo")

    If _MyriadDatabase Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No database")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
    End If
    If _Qae Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No qae")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
    End If
    If Not _Qae.QaeState.IsRunning Then
      ExitMethod2(DebugMode.Normal, $"Qae not running")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not running"), HttpStatusCode.Conflict)
    End If
    Dim wResult = _Qae.GoPressed(QaeGoReasonEnum.BoothController)
    ExitMethod2(DebugMode.Normal, $"result: {wResult.ToString}")
    Return wResult


  End Function

  ''' <summary>
  ''' itemIndex is a 0-based position in the Qae's active items. For example, with 5 items, 0 to 4
  ''' are accepted and 5 faults.
  ''' </summary>
  Public Sub QaeToggleItemChainType(ByVal itemIndex As Integer) Implements IPlayoutDuplexSvc.QaeToggleItemChainType, IPlayoutSimpleSvc.QaeToggleItemChainType
    Dim wDbgLvl As DebugMode = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"itemIndex: {itemIndex.ToString}")

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("QaeToggleItemChainType")

    If _MyriadDatabase Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No database")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
    End If
    If _Qae Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No qae")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
    End If
    If Not _Qae.QaeState.IsRunning Then
      ExitMethod2(DebugMode.Normal, $"Qae not running")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not running"), HttpStatusCode.Conflict)
    End If
    If itemIndex < 0 Or itemIndex >= _Qae.ActiveItems.ItemsCount Then
      ExitMethod2(DebugMode.Normal, $"Item not in QAE")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Item not in QAE"), HttpStatusCode.Conflict)
    End If

    Dim wItem = _Qae.ActiveItems.QaeItems(itemIndex)
    ' The toggle is started asynchronously and not awaited, so the method cannot report its
    ' outcome. Success is only assumed, as the exit log states.
    _Qae.ToggleItemChainTypeAsync(wItem)
    ExitMethod2(DebugMode.Normal, $"result: assumed Ok")


  End Sub

  ''' <summary>
  ''' Unlike QaeGo and QaeToggleItemChainType, this method does not require the Qae to be running,
  ''' only to exist. The requested mode is recorded as a metrics property.
  ''' </summary>
  Public Function QaeChangeMode(mode As QaeModeEnum) As Boolean Implements IPlayoutDuplexSvc.QaeChangeMode, IPlayoutSimpleSvc.QaeChangeMode
    Dim wDbgLvl = DebugMode.Normal

    EnterMethod2(wDbgLvl, $"mode: {mode.ToString}")

    ' Collect Metrics for this event
    MetricsWatcher.TrackEvent("QaeChangeMode", GetPropertiesFromPairsArray("mode", mode.ToString), Nothing)

    If _MyriadDatabase Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No database")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
    End If
    If _Qae Is Nothing Then
      ExitMethod2(DebugMode.Normal, $"No qae")
      Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
    End If
    With _Qae
      ' The mode change is applied relative to LastHighlightedLogItemSequence and is started
      ' without being awaited. Once the preconditions pass, the method always returns True,
      ' whatever the change later does.
      .ChangeModeAsync(.LastHighlightedLogItemSequence, mode, IQae.ChangeModeReasonEnum.BoothController, True, False, True)
    End With
    Dim wResult = True
    ExitMethod2(DebugMode.Normal, $"result: {wResult.ToString}")
    Return wResult

  End Function

#End Region


#Region " Properties "

#Region " PlayoutCoreServices "

#Region " Qae "

#End Region

#End Region

#End Region


#Region " Database "

#End Region


#Region " Media Engine "

#End Region


End Class

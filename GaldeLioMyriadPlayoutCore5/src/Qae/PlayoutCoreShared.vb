Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' Helpers shared by the whole GaldeLio.MyriadPlayoutCore5 library and its callers.
''' </summary>
Partial Public NotInheritable Class PlayoutCoreShared

    ''' <summary>
    ''' Who executed a view's command, when it asks (a log view's JumpToNow, for instance).
    ''' </summary>
    Public Enum DelegateCommandCallerTypeEnum
        User = 0
        ExternalCommand
        LayoutTile
        Hardware
    End Enum

#Region "quick play"

    ''' <summary>
    ''' Plays the item on a player of the owner's engine: the player playerIndex when above 0,
    ''' else its first free player (destinationPlayer leaves the choice to the engine). In
    ''' SinglePlay mode a player already holding the item plays it rather than a second one.
    ''' Returns the player; Nothing when no player could take or play it. myriadDatabase and
    ''' refreshDisplay are the callers' and change nothing here.
    ''' </summary>
    Public Shared Function QuickPlayMediaItem(mediaItem As MediaItem,
                                              Optional forcePlay As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Default,
                                              Optional playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum = MediaEngCoreShared.PlayMediaSourceEnum.Unknown,
                                              Optional destinationPlayer As PlayerOrderSettings.ItemTypesEnum = PlayerOrderSettings.ItemTypesEnum.NotSet,
                                              Optional owner As MediaEngine = Nothing,
                                              Optional myriadDatabase As MyriadDatabase = Nothing,
                                              Optional playerIndex As Integer = 0,
                                              Optional refreshDisplay As Boolean = False) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {mediaItem?.MediaId} {forcePlay} player {playerIndex}")
        Dim player As MediaPlayerBase = GetQuickPlayer(mediaItem, forcePlay, owner, playerIndex)
        Dim params As New MediaPlayerBase.ItemParams With {.ActionSource = ActionSourceOf(playMediaSource)}
        Dim played As Boolean
        If player Is Nothing Then
            played = False
        ElseIf IsHolding(player, mediaItem) AndAlso forcePlay = QuickPlayMediaModeEnum.SinglePlay Then
            played = player.State.IsPlaying OrElse player.Play(params.ActionSource)
        Else
            played = player.PlayItem(mediaItem, params)
        End If
        ExitMethod2(DebugMode.Normal, If(played, $"player {player.Reference}", "not played"))
        Return If(played, player, Nothing)
    End Function

    ''' <summary>
    ''' QuickPlayMediaItem, but the item is only cued; in SinglePlay mode a player already
    ''' holding it is returned as it is.
    ''' </summary>
    Public Shared Function QuickCueMediaItem(mediaItem As MediaItem,
                                             Optional forcePlay As QuickPlayMediaModeEnum = QuickPlayMediaModeEnum.Default,
                                             Optional playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum = MediaEngCoreShared.PlayMediaSourceEnum.Unknown,
                                             Optional destinationPlayer As PlayerOrderSettings.ItemTypesEnum = PlayerOrderSettings.ItemTypesEnum.NotSet,
                                             Optional owner As MediaEngine = Nothing,
                                             Optional myriadDatabase As MyriadDatabase = Nothing,
                                             Optional playerIndex As Integer = 0,
                                             Optional refreshDisplay As Boolean = False) As MediaPlayerBase
        EnterMethod2(DebugMode.Normal, $"media id {mediaItem?.MediaId} {forcePlay} player {playerIndex}")
        Dim player As MediaPlayerBase = GetQuickPlayer(mediaItem, forcePlay, owner, playerIndex)
        Dim cued As Boolean
        If player Is Nothing Then
            cued = False
        ElseIf IsHolding(player, mediaItem) AndAlso forcePlay = QuickPlayMediaModeEnum.SinglePlay Then
            cued = True
        Else
            cued = player.CueItem(mediaItem, New MediaPlayerBase.ItemParams With {.ActionSource = ActionSourceOf(playMediaSource)})
        End If
        ExitMethod2(DebugMode.Normal, If(cued, $"player {player.Reference}", "not cued"))
        Return If(cued, player, Nothing)
    End Function

    Private Shared Function GetQuickPlayer(mediaItem As MediaItem, forcePlay As QuickPlayMediaModeEnum, owner As MediaEngine, playerIndex As Integer) As MediaPlayerBase
        If mediaItem Is Nothing OrElse owner Is Nothing Then Return Nothing
        Dim player As MediaPlayerBase = Nothing
        If playerIndex > 0 Then
            owner.MediaPlayers.Players.TryGetValue(playerIndex, player)
            Return player
        End If
        If forcePlay = QuickPlayMediaModeEnum.SinglePlay Then player = owner.MediaPlayers.GetPlayerByMediaId(mediaItem.MediaId)
        Return If(player, owner.MediaPlayers.GetAvailablePlayer(mediaItem.ContentType))
    End Function

    Private Shared Function IsHolding(player As MediaPlayerBase, mediaItem As MediaItem) As Boolean
        Return player.State.MediaItem IsNot Nothing AndAlso player.State.MediaItem.MediaId = mediaItem.MediaId
    End Function

    ''' <summary>
    ''' The service, a remote control and the web all ask through the media service.
    ''' </summary>
    Private Shared Function ActionSourceOf(playMediaSource As MediaEngCoreShared.PlayMediaSourceEnum) As PlayerEventArgs.ActionSourceEnum
        If playMediaSource = MediaEngCoreShared.PlayMediaSourceEnum.Unknown Then Return PlayerEventArgs.ActionSourceEnum.Unknown
        Return PlayerEventArgs.ActionSourceEnum.MediaService
    End Function

#End Region

#Region "screens"

    ''' <summary>
    ''' A screen's shape as bit flags: a 21:9 screen also carries the 16:9 flag of its height
    ''' (1080 below 1440 pixels high, else 1440); MultipleScreens when more than one is used.
    ''' </summary>
    <Flags>
    Public Enum ScreenAspectRatioEnum
        Unknown = 0
        _4_3_Landscape = 1
        _16_10_Landscape = 2
        _16_9_Landscape_1080 = 4
        _16_9_Landscape_1440 = 8
        _21_9_Landscape = 16
        Portrait = 32
        MultipleScreens = 64
    End Enum

    ''' <summary>
    ''' The shape of screen firstScreen (1-based, in the system's order of monitors) when
    ''' screenCount screens are used; Unknown when there is no such screen.
    ''' </summary>
    Public Shared Function GetSystemAspectRatio(firstScreen As Integer, screenCount As Integer) As ScreenAspectRatioEnum
        Dim bounds As New List(Of MonitorRect)
        EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero, Function(m As IntPtr, dc As IntPtr, ByRef r As MonitorRect, d As IntPtr)
                                                          bounds.Add(r)
                                                          Return True
                                                      End Function, IntPtr.Zero)
        If firstScreen < 1 OrElse firstScreen > bounds.Count Then Return ScreenAspectRatioEnum.Unknown
        Dim b = bounds(firstScreen - 1)
        Return GetAspectRatio(b.Right - b.Left, b.Bottom - b.Top) Or If(screenCount > 1, ScreenAspectRatioEnum.MultipleScreens, ScreenAspectRatioEnum.Unknown)
    End Function

    ''' <summary>
    ''' The shape of a screen of width x height pixels.
    ''' </summary>
    Private Shared Function GetAspectRatio(width As Integer, height As Integer) As ScreenAspectRatioEnum
        If width <= 0 OrElse height <= 0 Then Return ScreenAspectRatioEnum.Unknown
        Dim ratio As Double = width / height
        Dim heightFlag = If(height < 1440, ScreenAspectRatioEnum._16_9_Landscape_1080, ScreenAspectRatioEnum._16_9_Landscape_1440)
        If ratio < 1 Then Return ScreenAspectRatioEnum.Portrait
        If ratio < 1.45 Then Return ScreenAspectRatioEnum._4_3_Landscape
        If ratio < 1.7 Then Return ScreenAspectRatioEnum._16_10_Landscape
        If ratio < 2 Then Return heightFlag
        Return ScreenAspectRatioEnum._21_9_Landscape Or heightFlag
    End Function

    Private Structure MonitorRect
        Public Left, Top, Right, Bottom As Integer
    End Structure

    Private Delegate Function MonitorEnumProc(monitor As IntPtr, dc As IntPtr, ByRef bounds As MonitorRect, data As IntPtr) As Boolean

    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function EnumDisplayMonitors(dc As IntPtr, clip As IntPtr, callback As MonitorEnumProc, data As IntPtr) As Boolean
    End Function

#End Region

#Region "commands and services"

    ''' <summary>
    ''' Who executed the command whose call stack this is: the macro command processor
    ''' (a Commands namespace), the hardware (a Hardware namespace) or else the user.
    ''' </summary>
    Public Shared Function GetDelegateCommandCallerType(stack As StackTrace) As DelegateCommandCallerTypeEnum
        For Each f In stack.GetFrames()
            Dim ns As String = If(f.GetMethod()?.DeclaringType?.Namespace, "")
            If ns.EndsWith(".Commands") Then Return DelegateCommandCallerTypeEnum.ExternalCommand
            If ns.EndsWith(".Hardware") Then Return DelegateCommandCallerTypeEnum.Hardware
        Next
        Return DelegateCommandCallerTypeEnum.User
    End Function

    ''' <summary>
    ''' Tells the user how to let the playout service listen on the HTTP port (URL reservation and firewall).
    ''' </summary>
    Public Shared Sub DisplayHttpServiceInformation(port As Integer)
        System.Windows.MessageBox.Show(String.Format("To let Myriad listen for HTTP control on port {0}, run these commands as an administrator:" & vbLf & vbLf &
                                                     "netsh http add urlacl url=http://+:{0}/ user=Everyone" & vbLf &
                                                     "netsh advfirewall firewall add rule name=""Myriad Playout HTTP"" dir=in action=allow protocol=TCP localport={0}", port),
                                       GetApplicationTitle(), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
    End Sub

#End Region

    ''' <summary>
    ''' A row of a Media Pack's contents.csv (by its header names): an audio file of the pack and
    ''' the item type (and sweeper) whose first free media id it is imported to.
    ''' </summary>
    Public Class MediaPackContentsItem
        Public Property Filename As String = ""
        Public Property ItemType As Integer
        Public Property IsSweeper As Boolean
    End Class

End Class

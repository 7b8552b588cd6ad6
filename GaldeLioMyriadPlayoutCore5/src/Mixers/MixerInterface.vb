Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A broadcast mixer that Myriad works with. Its channels are numbered from 0: the microphones
''' from FirstMicChannel, and Myriad's players from FirstMyriadChannel, one channel for each player
''' in the order of the players' Reference. A mixer class reads the desk over its own connection
''' and reports what it sees through FaderOpened, FaderClosed, ChannelButtonPressed,
''' FaderLine1/FaderLine2 and MicLiveActive; it lights the desk's lamps in SendLEDColor.
''' Changes of a fader and of mic-live are raised as ChannelFaderStateChangeEvent and
''' MicLiveActiveChangeEvent. Where the mixer says so (UseChannelButtonsAsTrigger,
''' UseFaderStateAsTrigger), a channel's button or fader works the player on that channel.
''' </summary>
Public MustInherit Class MixerInterface

#Region "Nested types"

    ''' <summary>
    ''' One channel of the desk as Myriad last heard of it, and the lamp Myriad gave it.
    ''' </summary>
    Public Class ChannelState

        ''' <summary>
        ''' A channel lamp's colour. The AEQ names the colours; the SRM's names stand for the same
        ''' lamps where they are the same (LED_OFF, LED_YELLOW, LED_GREEN) and add its own.
        ''' </summary>
        Public Enum LedColorEnum
            Black = 0
            Yellow = 1
            Orange = 2
            Purple = 3
            Cyan = 4
            Green = 5
            LED_OFF = Black
            LED_YELLOW = Yellow
            LED_GREEN = Green
            LED_PURPLE_FLASH = 6
            LED_GREEN_IN_BREAK = 7
            LED_ORANGE_IN_BREAK = 8
        End Enum

        <Flags>
        Public Enum FaderStateFlags
            CLOSED = 0
            OPEN = 1
            ''' <summary>
            ''' The desk has not told us yet (or the connection was stopped).
            ''' </summary>
            NotSet = 2
        End Enum

        Public Property LedColor As LedColorEnum = LedColorEnum.Black

        Public Property FaderState As FaderStateFlags = FaderStateFlags.NotSet

        ''' <summary>
        ''' True once the desk has reported this fader since the connection started.
        ''' </summary>
        Public Property FaderStateRecieved As Boolean

        ''' <summary>
        ''' The channel has its second line (not Myriad's player) selected: FaderLine2.
        ''' </summary>
        Friend Property OnLine2 As Boolean

    End Class

    ''' <summary>
    ''' What the desk's buttons and faders do to Myriad's players (PlayoutSettings.Mixer.Behaviour).
    ''' </summary>
    Public Class BehaviourSettings

        ''' <summary>
        ''' A fader closed on a playing player (fader-start mixers) pauses it and cues it back to
        ''' its start, ready to preview again.
        ''' </summary>
        Public Property RestorePreviewOnFaderClose As Boolean = True

        ''' <summary>
        ''' The channel button of a playing player cues it back to its start instead of pausing it.
        ''' </summary>
        Public Property RecuePlayersOnButtonPress As Boolean

        ''' <summary>
        ''' The channel button of a player in preview mode cues it back to its start instead of
        ''' starting it.
        ''' </summary>
        Public Property RecuePreviewPlayersOnButtonPress As Boolean = True

    End Class

    Public Class ChannelChangeEventArgs
        Inherits EventArgs

        Public Sub New(channelIndex As Integer, channelState As ChannelState)
            Me.ChannelIndex = channelIndex
            Me.ChannelState = channelState
        End Sub

        Public ReadOnly Property ChannelIndex As Integer

        Public ReadOnly Property ChannelState As ChannelState

    End Class

    Public Class MicLiveActiveChangeEventArgs
        Inherits EventArgs

        Public Sub New(micLiveActive As Boolean)
            Me.MicLiveActive = micLiveActive
        End Sub

        Public ReadOnly Property MicLiveActive As Boolean

    End Class

#End Region

#Region "Events"

    ''' <summary>
    ''' A channel's fader changed state (open, closed or not set).
    ''' </summary>
    Public Event ChannelFaderStateChangeEvent(sender As MixerInterface, e As ChannelChangeEventArgs)

    Public Event MicLiveActiveChangeEvent(sender As MixerInterface, e As MicLiveActiveChangeEventArgs)

#End Region

#Region "Properties"

    ''' <summary>
    ''' The media engine whose players are on the desk's Myriad channels.
    ''' </summary>
    Protected WithEvents _MediaEngine As MediaEngine

    Public MustOverride ReadOnly Property NumberChannels As Short
    Public MustOverride ReadOnly Property FirstMicChannel As Short
    Public MustOverride ReadOnly Property NumberMicChannels As Short
    Public MustOverride ReadOnly Property FirstMyriadChannel As Short
    Public MustOverride ReadOnly Property NumberMyriadChannels As Short
    Public MustOverride ReadOnly Property MixerType As String

    ''' <summary>
    ''' A Myriad channel's button plays, pauses or cues its player (ChannelButtonPressed).
    ''' </summary>
    Protected MustOverride ReadOnly Property UseChannelButtonsAsTrigger As Boolean

    ''' <summary>
    ''' Opening a Myriad channel's fader plays its player, closing it pauses it.
    ''' </summary>
    Protected MustOverride ReadOnly Property UseFaderStateAsTrigger As Boolean

    ''' <summary>
    ''' Where the mixer is (PlayoutSettings.Mixer.Connection): its own form for each mixer.
    ''' </summary>
    Public Property ConnectionSettings As String = ""

    Public Property Behaviour As New BehaviourSettings

    ''' <summary>
    ''' One for each channel, made by Initialise.
    ''' </summary>
    Public ReadOnly Property ChannelStates As New List(Of ChannelState)

    Public Property MixerSerialNumber As String = ""
    Public Property MixerUID As String = ""
    Public Property MixerFWVersion As String = ""

    Private _MicLiveActive As Boolean
    ''' <summary>
    ''' A microphone is live on the desk.
    ''' </summary>
    Public Property MicLiveActive As Boolean
        Get
            Return _MicLiveActive
        End Get
        Protected Set(value As Boolean)
            If _MicLiveActive <> value Then
                _MicLiveActive = value
                RaiseEvent MicLiveActiveChangeEvent(Me, New MicLiveActiveChangeEventArgs(value))
            End If
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <param name="hardwareManager">The station's Hardware.HardwareManager, which the mixers are
    ''' given; the base keeps nothing of it.</param>
    Public Sub New(mediaEngine As MediaEngine, hardwareManager As Object)
        _MediaEngine = mediaEngine
    End Sub

    ''' <summary>
    ''' Makes the channels' states, once the settings are in and before StartConnection.
    ''' </summary>
    Public Sub Initialise()
        ChannelStates.Clear()
        For i = 0 To NumberChannels - 1
            ChannelStates.Add(New ChannelState)
        Next
    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Connects to the desk at ConnectionSettings; False when it can't.
    ''' </summary>
    Public MustOverride Function StartConnection() As Boolean

    ''' <summary>
    ''' Disconnects from the desk and forgets its faders and mic-live.
    ''' </summary>
    Public MustOverride Sub StopConnection()

#End Region

#Region "Lamps"

    ''' <summary>
    ''' Gives a channel's lamp a colour, and tells the desk when it is a change.
    ''' </summary>
    Protected Sub SetLEDColor(index As Integer, value As ChannelState.LedColorEnum)
        With ChannelStates(index)
            If .LedColor = value Then Return
            .LedColor = value
        End With
        SendLEDColor(index, value)
    End Sub

    ''' <summary>
    ''' Tells the desk a lamp's colour; a desk without lamps Myriad can light leaves this as it is.
    ''' </summary>
    Protected Overridable Sub SendLEDColor(index As Integer, value As ChannelState.LedColorEnum)
    End Sub

#End Region

#Region "What the desk reports"

    ''' <summary>
    ''' Records a fader's state from the desk, raises ChannelFaderStateChangeEvent when it changed,
    ''' and, on a fader-start mixer, plays or pauses the player on the channel.
    ''' </summary>
    Protected Sub ProcessFaderStateChangeNotification(index As Integer, newState As ChannelState.FaderStateFlags)
        Dim state As ChannelState = ChannelStates(index)
        state.FaderStateRecieved = True
        If state.FaderState = newState Then Return
        state.FaderState = newState
        RaiseEvent ChannelFaderStateChangeEvent(Me, New ChannelChangeEventArgs(index, state))

        If Not UseFaderStateAsTrigger Then Return
        Dim player As MediaPlayerBase = GetChannelPlayer(index)
        If player Is Nothing Then Return
        If newState = ChannelState.FaderStateFlags.OPEN Then
            player.Play(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        ElseIf newState = ChannelState.FaderStateFlags.CLOSED AndAlso player.State.IsPlaying Then
            player.Pause(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
            If Behaviour.RestorePreviewOnFaderClose Then player.ReCue(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        End If
    End Sub

    Protected Sub FaderOpened(index As Integer)
        ProcessFaderStateChangeNotification(index, ChannelState.FaderStateFlags.OPEN)
    End Sub

    Protected Sub FaderClosed(index As Integer)
        ProcessFaderStateChangeNotification(index, ChannelState.FaderStateFlags.CLOSED)
    End Sub

    ''' <summary>
    ''' A channel's button was pressed. On a mixer whose buttons work the players, the player on a
    ''' Myriad channel is paused (or cued back) while it plays, else played (or, in preview mode,
    ''' cued back), as Behaviour says. Other channels, and indexes off the desk, do nothing.
    ''' </summary>
    Protected Sub ChannelButtonPressed(index As Integer)
        If Not UseChannelButtonsAsTrigger Then Return
        Dim player As MediaPlayerBase = GetChannelPlayer(index)
        If player Is Nothing Then Return
        Const USER = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User
        If player.State.IsPlaying Then
            If Behaviour.RecuePlayersOnButtonPress Then player.ReCue(USER) Else player.Pause(USER)
        ElseIf player.PreviewMode AndAlso Behaviour.RecuePreviewPlayersOnButtonPress Then
            player.ReCue(USER)
        Else
            player.Play(USER)
        End If
    End Sub

    ''' <summary>
    ''' The channel has its first line (Myriad's player) selected.
    ''' </summary>
    Protected Sub FaderLine1(index As Integer)
        ChannelStates(index).OnLine2 = False
    End Sub

    ''' <summary>
    ''' The channel has its second line selected: its fader and button leave the player alone.
    ''' </summary>
    Protected Sub FaderLine2(index As Integer)
        ChannelStates(index).OnLine2 = True
    End Sub

    ''' <summary>
    ''' The player on a Myriad channel that has its first line selected; otherwise Nothing.
    ''' </summary>
    Private Function GetChannelPlayer(index As Integer) As MediaPlayerBase
        If _MediaEngine Is Nothing OrElse index < FirstMyriadChannel OrElse index >= FirstMyriadChannel + NumberMyriadChannels Then Return Nothing
        If ChannelStates(index).OnLine2 Then Return Nothing
        Dim player As MediaPlayerBase = Nothing
        _MediaEngine.MediaPlayers.Players.TryGetValue(index - FirstMyriadChannel + 1, player)
        Return player
    End Function

#End Region

End Class

''' <summary>
''' A fader's state as the mixer tiles test it: fsActive is the OPEN bit of
''' MixerInterface.ChannelState.FaderStateFlags.
''' </summary>
<Flags>
Public Enum FaderStates
    fsActive = MixerInterface.ChannelState.FaderStateFlags.OPEN
End Enum

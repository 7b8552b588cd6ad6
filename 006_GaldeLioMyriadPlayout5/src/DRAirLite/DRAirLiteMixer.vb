Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.MixerInterface.ChannelState
Imports Newtonsoft.Json

Namespace DRAirLite
''' <summary>
''' The D&amp;R Airlite (or Webstation) console on USB, through its control library
''' (NativeMethods). Channels 0-1 are the microphones, 2-5 Myriad's players 1-4, 6-7 other
''' sources. The console is read every 100 ms into one DRAirliteChannel for each channel: a fader
''' moved opens or closes its channel, the ON key of a Myriad channel works its player, the A/B
''' selector picks the channel's line (A is Myriad's), and mic-live is on while a microphone's
''' fader is up. The players' states light the Myriad channels' track lamps.
''' </summary>
Public Class DRAirLiteMixer
    Inherits MixerInterface

    ''' <summary>
    ''' Which console to use; PlayoutSettings.Mixer.Connection holds it as JSON.
    ''' </summary>
    Public Class DRConnectionSettings
        ''' <summary>
        ''' The console's index on the USB bus, 0 for the first.
        ''' </summary>
        Public Property DeviceIndex As Integer
    End Class

#Region "Properties"

    Public Overrides ReadOnly Property NumberChannels As Short = 8
    Public Overrides ReadOnly Property FirstMicChannel As Short = 0
    Public Overrides ReadOnly Property NumberMicChannels As Short = 2
    Public Overrides ReadOnly Property FirstMyriadChannel As Short = 2
    Public Overrides ReadOnly Property NumberMyriadChannels As Short = 4
    Public Overrides ReadOnly Property MixerType As String = "DR"

    Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = True
    Protected Overrides ReadOnly Property UseFaderStateAsTrigger As Boolean = False

    ''' <summary>
    ''' What the console last said of each channel.
    ''' </summary>
    Private ReadOnly _Channels As New List(Of DRAirliteChannel)

    Private WithEvents _PollTimer As New Timers.Timer(100) With {.AutoReset = False}
    Private _IsConnected As Boolean

#End Region

#Region "Constructor"

    ''' <param name="favourites">Not used: the Airlite's keys fire no favourites.</param>
    Public Sub New(mediaEngine As MediaEngine, hardwareManager As Hardware.HardwareManager, favourites As FavouritesModel)
        MyBase.New(mediaEngine, hardwareManager)
        For i = 0 To NumberChannels - 1
            _Channels.Add(New DRAirliteChannel)
        Next
    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Opens the console named by ConnectionSettings (the first one when they are empty or not
    ''' valid), gives the Myriad channels' lamps their colours and starts reading the console.
    ''' </summary>
    Public Overrides Function StartConnection() As Boolean
        EnterMethod2(DebugMode.Normal)
        StopConnection()

        Dim settings As DRConnectionSettings = Nothing
        Try
            settings = JsonConvert.DeserializeObject(Of DRConnectionSettings)(ConnectionSettings)
        Catch ex As Exception
        End Try
        If settings Is Nothing Then settings = New DRConnectionSettings

        If Not NativeMethods.OpenDevice(settings.DeviceIndex) Then
            ExitMethod2(DebugMode.Normal, $"no console at {settings.DeviceIndex}")
            Return False
        End If

        For i = FirstMyriadChannel To FirstMyriadChannel + NumberMyriadChannels - 1
            SendLEDColor(i, ChannelStates(i).LedColor)
        Next
        _IsConnected = True
        _PollTimer.Start()

        ExitMethod2(DebugMode.Normal, "Success")
        Return True
    End Function

    ''' <summary>
    ''' Stops reading the console and closes it; the faders are not set and mic-live is off.
    ''' </summary>
    Public Overrides Sub StopConnection()
        EnterMethod2(DebugMode.Normal)
        _IsConnected = False
        _PollTimer.Stop()
        NativeMethods.CloseDevice()

        For i = 0 To NumberChannels - 1
            ProcessFaderStateChangeNotification(i, FaderStateFlags.NotSet)
            ChannelStates(i).FaderStateRecieved = False
            _Channels(i) = New DRAirliteChannel
        Next
        MicLiveActive = False

        ExitMethod2(DebugMode.Normal)
    End Sub

#End Region

#Region "Reading the console"

    ''' <summary>
    ''' Reports what changed on the console since the last reading (every fader on the first).
    ''' </summary>
    Private Sub _PollTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PollTimer.Elapsed
        For i = 0 To NumberChannels - 1
            Dim faderUp, channelOn As Boolean
            Dim source As NativeMethods.SrcSelID
            If Not NativeMethods.GetChannelState(i, faderUp, channelOn, source) Then Continue For

            With _Channels(i)
                If .SourceSelection <> source Then
                    .SourceSelection = source
                    If source = NativeMethods.SrcSelID.SourceA Then FaderLine1(i) Else FaderLine2(i)
                End If
                If .IsFaderUp <> faderUp OrElse Not ChannelStates(i).FaderStateRecieved Then
                    .IsFaderUp = faderUp
                    If faderUp Then FaderOpened(i) Else FaderClosed(i)
                End If
                ' Each press of the ON key turns the channel on or off.
                If .IsChannelOn <> channelOn Then
                    .IsChannelOn = channelOn
                    ChannelButtonPressed(i)
                End If
            End With
        Next

        MicLiveActive = _Channels.Skip(FirstMicChannel).Take(NumberMicChannels).Any(Function(c) c.IsFaderUp)

        If _IsConnected Then _PollTimer.Start()
    End Sub

#End Region

#Region "Lamps"

    Private Sub _MediaEngine_ActionEvent(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs) Handles _MediaEngine.ActionEvent
        Dim index As Integer = FirstMyriadChannel + player.Reference - 1
        If index < FirstMyriadChannel OrElse index >= FirstMyriadChannel + NumberMyriadChannels Then Return

        Select Case e.Action
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
                SetLEDColor(index, LedColorEnum.Black)
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Cued, MediaPlayerState.PlayerEventArgs.ActionEnum.Paused
                SetLEDColor(index, LedColorEnum.Yellow)
            Case MediaPlayerState.PlayerEventArgs.ActionEnum.Started, MediaPlayerState.PlayerEventArgs.ActionEnum.PositionChange
                SetLEDColor(index, If(player.State.CurrentSection = MediaPlayerState.CurrentSectionEnum.Extro, LedColorEnum.Orange, LedColorEnum.Green))
        End Select
    End Sub

    ''' <summary>
    ''' Lights a channel's track lamp: off, cued (yellow), ending (orange) or playing (the other
    ''' colours).
    ''' </summary>
    Protected Overrides Sub SendLEDColor(index As Integer, value As LedColorEnum)
        Dim track As NativeMethods.TrackID
        Select Case value
            Case LedColorEnum.Black
                track = NativeMethods.TrackID.None
            Case LedColorEnum.Yellow
                track = NativeMethods.TrackID.Cued
            Case LedColorEnum.Orange, LedColorEnum.LED_ORANGE_IN_BREAK
                track = NativeMethods.TrackID.Ending
            Case Else
                track = NativeMethods.TrackID.Playing
        End Select
        If NativeMethods.SetTrack(index, track) Then _Channels(index).TrackState = track
    End Sub

#End Region

End Class
End Namespace

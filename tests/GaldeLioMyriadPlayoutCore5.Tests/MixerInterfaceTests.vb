''' <summary>
''' MixerInterface, through a mixer whose desk is the test: it reports the faders the test moves,
''' and mic-live while a microphone's fader is open (as the AEQ works it out).
''' </summary>
Public Class MixerInterfaceTests

    Private Class TestMixer
        Inherits MixerInterface

        Public Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Public Overrides ReadOnly Property NumberChannels As Short = 4
        Public Overrides ReadOnly Property FirstMicChannel As Short = 0
        Public Overrides ReadOnly Property NumberMicChannels As Short = 2
        Public Overrides ReadOnly Property FirstMyriadChannel As Short = 2
        Public Overrides ReadOnly Property NumberMyriadChannels As Short = 2
        Public Overrides ReadOnly Property MixerType As String = "Test"
        Protected Overrides ReadOnly Property UseChannelButtonsAsTrigger As Boolean = False
        Protected Overrides ReadOnly Property UseFaderStateAsTrigger As Boolean = False

        Public Overrides Function StartConnection() As Boolean
            Return True
        End Function

        Public Overrides Sub StopConnection()
        End Sub

        Public Sub MoveFader(index As Integer, open As Boolean)
            If open Then FaderOpened(index) Else FaderClosed(index)
            MicLiveActive = ChannelStates.Take(NumberMicChannels).Any(Function(c) c.FaderState = ChannelState.FaderStateFlags.OPEN)
        End Sub
    End Class

    <Fact>
    Public Sub FaderAndMicLiveChangesAreRaised()
        Dim mixer As New TestMixer
        mixer.Initialise()
        Dim faders As New List(Of String)
        Dim micLive As New List(Of Boolean)
        AddHandler mixer.ChannelFaderStateChangeEvent, Sub(s, e) faders.Add($"{e.ChannelIndex} {e.ChannelState.FaderState}")
        AddHandler mixer.MicLiveActiveChangeEvent, Sub(s, e) micLive.Add(e.MicLiveActive)

        mixer.MoveFader(1, True)
        mixer.MoveFader(1, True)
        mixer.MoveFader(3, True)
        mixer.MoveFader(1, False)

        Assert.Equal({"1 OPEN", "3 OPEN", "1 CLOSED"}, faders)
        Assert.Equal({True, False}, micLive)
    End Sub

End Class

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine
Imports PlayerEventArgs = GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs

''' <summary>
''' A player host's subscribers over WCF on loopback: the player's events reach them, and the
''' silent ones are dropped. The subscribers are added the way SubscribeToPlayerEvents adds them,
''' through a probe service, and the player is driven directly: the host's listener, that method
''' and the operations that log go through the WPF application.
''' </summary>
Public Class PlayerSubscribersTests
    Implements IDisposable

    <ServiceContract(CallbackContract:=GetType(IMediaEngineServerPlayerCallback), SessionMode:=SessionMode.Required)>
    Public Interface ISubscribeProbe
        <OperationContract> Sub Subscribe(reference As String)
    End Interface

    ''' <summary>
    ''' A single instance, so every subscription goes into the one host the test set on it.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant)>
    Public Class SubscribeProbe
        Implements ISubscribeProbe
        Public Host As MediaPlayerRemoteHost
        Public Sub Subscribe(reference As String) Implements ISubscribeProbe.Subscribe
            ' Builds the subscriber from the probe call's context and marks it as having
            ' communicated before adding it, so the time-out check counts from the subscription.
            Dim subscriber As New PlayerSubscriber("probe " & reference, reference, OperationContext.Current)
            subscriber.HasCommunicated()
            Host.PlayerSubscribers.Add(subscriber)
        End Sub
    End Class

    ''' <summary>
    ''' Callbacks may run on any thread and at the same time. The BlockingCollection keeps their
    ''' order of arrival for NextCall.
    ''' </summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Public Class Client
        Implements IMediaEngineServerPlayerCallback
        Public ReadOnly Received As New BlockingCollection(Of String)
        Public Sub ItemCued(item As MediaPlayerLocal.ItemCuedEventClass) Implements IMediaEngineServerPlayerCallback.ItemCued
            Received.Add($"ItemCued {item.MediaItem.MediaId}")
        End Sub
        Public Sub MediaItemChanged(newMediaItem As MediaItem) Implements IMediaEngineServerPlayerCallback.MediaItemChanged
            Received.Add($"MediaItemChanged {newMediaItem?.MediaId}")
        End Sub
        ''' <summary>
        ''' Records the call and answers False.
        ''' </summary>
        Public Function PreviewAction(e As PlayerEventArgs) As Boolean Implements IMediaEngineServerPlayerCallback.PreviewAction
            Received.Add($"PreviewAction {e.Action}")
            Return False
        End Function
        Public Sub Action(e As PlayerEventArgs) Implements IMediaEngineServerPlayerCallback.Action
            Received.Add($"Action {e.Action}")
        End Sub
        Public Sub CurrentVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.CurrentVolumeChanged
            Received.Add($"CurrentVolumeChanged {newVolume.ToInvariantString()}")
        End Sub
        Public Sub DefaultVolumeChanged(newVolume As Single) Implements IMediaEngineServerPlayerCallback.DefaultVolumeChanged
            Received.Add($"DefaultVolumeChanged {newVolume.ToInvariantString()}")
        End Sub
        Public Sub PositionLevelsChanged(e As PositionLevelChangedEventArgs) Implements IMediaEngineServerPlayerCallback.PositionLevelsChanged
            Received.Add("PositionLevelsChanged")
        End Sub
        ''' <summary>
        ''' After ten seconds it returns "nothing" instead of throwing, so a missing call shows up
        ''' as a failed equality.
        ''' </summary>
        Public Function NextCall() As String
            Dim result As String = Nothing
            Return If(Received.TryTake(result, TimeSpan.FromSeconds(10)), result, "nothing")
        End Function
    End Class

    Private ReadOnly _Engine As New MediaEngine
    Private ReadOnly _Host As MediaPlayerRemoteHost
    Private ReadOnly _ProbeHost As ServiceHost
    Private ReadOnly _Address As String
    Private ReadOnly _Factories As New List(Of DuplexChannelFactory(Of ISubscribeProbe))

    ''' <summary>
    ''' Runs before each test: an engine-host player, a host around it, and a probe service on a
    ''' free loopback port.
    ''' </summary>
    Public Sub New()
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, NewProfile(Nothing), "", True))
        Assert.True(_Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        _Host = New MediaPlayerRemoteHost(_Engine.MediaPlayers.Players(1))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        _Address = $"net.tcp://127.0.0.1:{DirectCast(listener.LocalEndpoint, IPEndPoint).Port}/probe"
        listener.Stop()
        _ProbeHost = New ServiceHost(New SubscribeProbe With {.Host = _Host})
        _ProbeHost.AddServiceEndpoint(GetType(ISubscribeProbe), New NetTcpBinding(SecurityMode.None), _Address)
        _ProbeHost.Open()
    End Sub

    ''' <summary>
    ''' Each client gets its own factory and channel, and so its own session and callback. The
    ''' factories are kept so Dispose can abort them.
    ''' </summary>
    Private Function Subscribe(reference As String) As Client
        Dim client As New Client
        Dim factory As New DuplexChannelFactory(Of ISubscribeProbe)(New InstanceContext(client), New NetTcpBinding(SecurityMode.None), _Address)
        _Factories.Add(factory)
        factory.CreateChannel().Subscribe(reference)
        Return client
    End Function

    ''' <summary>
    ''' Clears the subscribers first, then aborts the client channels, the probe service and the
    ''' engine's players.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Host.PlayerSubscribers.Clear()
        _Factories.ForEach(Sub(f) f.Abort())
        _ProbeHost.Abort()
        _Engine.TerminatePlayers()
    End Sub

    <Fact>
    Public Sub ThePlayersEventsReachEverySubscriber()
        Dim first = Subscribe("first")
        Dim second = Subscribe("second")
        Dim item As New MediaItem With {.MediaId = 5, .MediaLocation = NewWaveFile(TimeSpan.FromSeconds(0.5))}

        ' The player is driven directly and the volume is set through the host. Each client must
        ' then receive the same four calls, in this order.
        Assert.True(_Host.MediaPlayer.CueItem(item, Nothing))
        Assert.True(_Host.SetCurrentVolume(0.25))
        For Each client In {first, second}
            Assert.Equal("MediaItemChanged 5", client.NextCall())
            Assert.Equal("ItemCued 5", client.NextCall())
            Assert.Equal("Action Cued", client.NextCall())
            Assert.Equal("CurrentVolumeChanged 0.25", client.NextCall())
        Next
    End Sub

    <Fact>
    Public Sub ASubscriberSilentForLongerThanTheTimeOutIsDropped()
        ' A one-second time-out in the host's application settings, set on the shared default
        ' settings object.
        Global.GaldeLio.MyriadMediaEngineHost5.My.MySettings.Default("SubscriberTimeOut") = TimeSpan.FromSeconds(1)
        Subscribe("silent")
        ' 1.5 s is longer than the 1 s time-out for "silent", while "recent" subscribes just
        ' before the check.
        Threading.Thread.Sleep(1500)
        Subscribe("recent")

        _Host.CheckSubscribersAlive()
        ' A dropped subscriber stays in the list here and is told apart by its channel state,
        ' looked up by connection reference.
        Dim states = _Host.PlayerSubscribers.ToDictionary(Function(s) s.ConnectionReference, Function(s) s.CallbackIComm.State)
        Assert.Equal(CommunicationState.Closed, states("silent"))
        Assert.Equal(CommunicationState.Opened, states("recent"))
    End Sub

End Class

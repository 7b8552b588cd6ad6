Imports GaldeLio.MyriadMediaEngineCore5.RemoteMediaEngine

''' <summary>
''' A media engine's connection to a media engine host (005) at "host:port": its engine service
''' (IMediaEngineServer at net.tcp://host:port/MyriadMediaEngine5), from which it takes the host's
''' settings, players' state, play logs and fallback list state. It pings the host and the remote
''' players every 10 seconds, so they keep the subscriptions, and tells the engine when the host
''' goes or can't be reached.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class RemoteMediaEngineClient
    Implements IMediaEngineServerCallback, IDisposable

    Public Const DefaultPort As Integer = 9191

    Private ReadOnly _Engine As MediaEngine
    Private ReadOnly _BaseAddress As String
    Private _Factory As DuplexChannelFactory(Of IMediaEngineServer)
    Private _Channel As IMediaEngineServer
    Private WithEvents _PingTimer As New Timers.Timer(10000)

    ''' <summary>
    ''' The binding of the engine host's services: plain net.tcp, with the reliable session the
    ''' host asks for where WCF has one (Mono's has none; a host there listens without).
    ''' </summary>
    Friend Shared Function NewBinding() As NetTcpBinding
        Return New NetTcpBinding(SecurityMode.None, True)
    End Function

    ''' <summary>
    ''' A connection to the host at hostAndPort ("host:9191"; the port defaults to 9191).
    ''' </summary>
    Friend Sub New(engine As MediaEngine, hostAndPort As String)
        _Engine = engine
        If Not hostAndPort.Contains(":") Then hostAndPort &= $":{DefaultPort}"
        _BaseAddress = $"net.tcp://{hostAndPort}/MyriadMediaEngine5"
    End Sub

    ''' <summary>
    ''' Whether the host is playing its fallback list.
    ''' </summary>
    Public ReadOnly Property FallbackMediaListIsRunning As Boolean

    ''' <summary>
    ''' Subscribes to the host's events and returns its players, subscribed to in turn.
    ''' </summary>
    Friend Function Connect(subscriberDescription As String, connectionReference As String) As List(Of MediaPlayerRemote)
        ___BRDebug.EnterMethod2(MediaEngCoreShared.DebugMode, _BaseAddress)
        _Factory = New DuplexChannelFactory(Of IMediaEngineServer)(New InstanceContext(Me), NewBinding(), New EndpointAddress(_BaseAddress))
        _Channel = _Factory.CreateChannel()
        Dim result = _Channel.SubscribeToEngineEvents(subscriberDescription, connectionReference)
        If result <> IMediaEngineServer.ReturnCodeEnum.Success Then Throw New CommunicationException($"The engine host at {_BaseAddress} refused the subscription: {result}")
        _FallbackMediaListIsRunning = _Channel.GetFallbackListRunningState()
        Dim players As New List(Of MediaPlayerRemote)
        For Each summary In _Channel.GetPlayersState().OrderBy(Function(s) s.PlayerReference)
            Dim player As New MediaPlayerRemote(summary.PlayerReference, $"{_BaseAddress}/{summary.PlayerReference}", subscriberDescription, connectionReference)
            player.ReadSummaryState(summary)
            players.Add(player)
        Next
        _PingTimer.Start()
        ___BRDebug.ExitMethod2(MediaEngCoreShared.DebugMode, $"{players.Count} players")
        Return players
    End Function

    ''' <summary>
    ''' Collects the host's play logs into the engine's.
    ''' </summary>
    Public Function RetrievePlayLogsAsync() As Task
        Return Task.Run(
            Sub()
                Try
                    _Engine.AddPlayLogs(_Channel.GetPlayLogs(True))
                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                    ___BRDebug.ReportError($"retrieving the play logs of the engine host at {_BaseAddress}", ex, True)
                End Try
            End Sub)
    End Function

    Public Sub StopAndClearFallbackList()
        _Channel.StopAndClearFallbackList()
    End Sub

#Region "Callbacks"

    Public Sub PlayLogsAvailable(count As Integer) Implements IMediaEngineServerCallback.PlayLogsAvailable
        RetrievePlayLogsAsync()
    End Sub

    Public Sub FallbackMediaListRunningChanged(isRunning As Boolean) Implements IMediaEngineServerCallback.FallbackMediaListRunningChanged
        _FallbackMediaListIsRunning = isRunning
    End Sub

    Public Sub ServerTerminating() Implements IMediaEngineServerCallback.ServerTerminating
        _PingTimer.Stop()
        _Engine.RemoteEngineGone(False)
    End Sub

#End Region

    Private Sub _PingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PingTimer.Elapsed
        Dim alive As Boolean
        Try
            alive = _Channel.Ping() = IMediaEngineServer.ReturnCodeEnum.Success
        Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
            ___BRDebug.ReportError($"pinging the engine host at {_BaseAddress}", ex, True)
        End Try
        For Each player In _Engine.MediaPlayers.Players.Values.OfType(Of MediaPlayerRemote)()
            alive = player.Ping() AndAlso alive
        Next
        If Not alive Then
            _PingTimer.Stop()
            _Engine.RemoteEngineGone(True)
        End If
    End Sub

    ''' <summary>
    ''' Unsubscribes and drops the connection (aborted: Mono's WCF doesn't close a duplex channel
    ''' in time).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _PingTimer.Dispose()
        If _Channel Is Nothing Then Return
        Try
            _Channel.UnSubscribeFromEngineEvents()
        Catch ex As Exception
            ' The host has gone already: there is nothing to unsubscribe from.
        End Try
        DirectCast(_Channel, ICommunicationObject).Abort()
        _Factory.Abort()
    End Sub

End Class

Imports System.Net
Imports System.ServiceModel
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService

''' <summary>
''' 006's playout service as Application.vb starts it, on the ports of the playout settings, with
''' station 1's QAE (on the SQL Server stand-in and the Windows-audio stand-in) as AddActiveStation
''' gives it: the HTTP service answers in JSON, a net.tcp client pings, and a subscriber is sent
''' the QAE's events and told when the service ends.
''' </summary>
Public Class PlayoutSvcHostTests
    Implements IDisposable

    Private ReadOnly _ProgramData As String = Path.Combine(Path.GetTempPath(), "playoutsvc-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Engine As New MediaEngine
    Private _Radio As StationTestDatabase
    Private _Host As PlayoutSvcHost

    Public Sub New()
        ' The profile's settings read the registry: this run's own store.
        LicensingTestSetup.UseTestRegistry()
        Environment.SetEnvironmentVariable("ProgramData", _ProgramData)
        ' Created up front because StartService writes the wave file into this folder.
        Directory.CreateDirectory(_ProgramData)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both fields can still be Nothing here: NoListenerStartsWhenBothAreOff sets neither, and
        ' ASubscriberNotHeardFromIsDropped never sets _Radio. The folder is removed last, after
        ' the players that used the file in it are terminated.
        _Host?.ShutdownListeners()
        _Engine.TerminatePlayers()
        _Radio?.Dispose()
        Directory.Delete(_ProgramData, True)
    End Sub

    ''' <summary>
    ''' The profile's settings, with both listeners on free ports.
    ''' </summary>
    Private Shared Function NewSettings() As PlayoutSettings
        Dim settings As New PlayoutSettings
        Assert.True(settings.LoadProfile("Studio", False))
        ' Both listeners are enabled on separate ports, so StartupListeners has both an HTTP and a
        ' net.tcp endpoint to open.
        With settings.Connections
            .ServiceHostNetTcpEnabled = True
            .ServiceHostNetTcpPort = FreePort()
            .ServiceHostHttpEnabled = True
            .ServiceHostHttpPort = FreePort()
        End With
        Return settings
    End Function

    ''' <summary>
    ''' The service started, station 1's QAE in Auto on a log of one 30 s song of silence.
    ''' </summary>
    Private Function StartService(settings As PlayoutSettings) As QnxtAudioEngine
        _Radio = New StationTestDatabase
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim database As MyriadDatabase = _Radio.Open("Studio A")
        Dim wave = Path.Combine(_ProgramData, "one.wav")
        Using writer As New BinaryWriter(File.Create(wave))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' A RIFF header whose sizes are 36 plus the data length and the data length of
            ' 5,760,000, which matches the zero-filled body written on the next line.
            writer.Write({36 + 5760000, &H45564157, &H20746D66, 16, &H20001, 48000, 192000, &H100004, &H61746164, 5760000}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
            writer.Write(New Byte(5760000 - 1) {})
        End Using
        Assert.True(database.Media.WriteItem(New MediaItem(1, "One", TimeSpan.FromSeconds(30)) With {.MediaLocation = wave}))
        ' One log hour and one item at its start; the item's sequence is built from the same hour
        ' and index 0 that ChangeMode is given below.
        _Radio.Execute("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (1, @p0, 0)", nine)
        _Radio.Execute("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) VALUES (1, @p1, 0, 0, 1, 'One', @p0)",
                       nine, New LogItemSequence(nine, 0).Value)
        ' AndAlso skips CreatePlayers if the profile fails to load, and either failure fails the
        ' assert.
        Assert.True(_Engine.LoadProfile(MediaEngineSettings.LoadProfileAppTypeEnum.EngineHost, settings.ProfileName, "", True) AndAlso _Engine.CreatePlayers(MediaEngine.PlayerTypeEnum.EngineHost, True))
        Dim qae As New QnxtAudioEngine(database, _Engine, Nothing, Nothing, Nothing, Nothing) With {.StationId = 1}
        Assert.True(qae.ChangeMode(New LogItemSequence(nine, 0), DbCoreShared.QaeModeEnum.Auto, IQae.ChangeModeReasonEnum.User, False, False, True))
        Dim smartInfo As New SmartInfo.SmartInfoEngines(database, database.DatabaseSettings.SmartInfo, False)
        _Host = New PlayoutSvcHost(settings, database, _Engine, smartInfo.GetEngine(0, 0, True))
        ' The listeners start before StationId and Qae are set, and the tests only call the
        ' service after StartService returns.
        Assert.True(_Host.StartupListeners(True))
        _Host.StationId = 1
        _Host.Qae = qae
        Return qae
    End Function

    ''' <summary>
    ''' Subscribes a client as SubscribeToServiceEvents and RequestStartQaeEvents do; they can't run
    ''' here: they add to the subscribers through WPF's Application.Current.Dispatcher.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class SubscribeProbe
        Implements PlayoutSvcSubscriberTests.ISubscribeProbe
        Public Host As PlayoutSvcHost
        Public Function Subscribe() As String Implements PlayoutSvcSubscriberTests.ISubscribeProbe.Subscribe
            Host.ServiceSubscribers.Add(New PlayoutSvcSubscriber("Studio B", "b", OperationContext.Current) With {.QaeEventsRequested = True})
            Return ""
        End Function
    End Class

    <Fact>
    Public Sub ASubscriberIsSentTheQaeEventsAndHttpAnswersInJson()
        Dim settings = NewSettings()
        Dim qae = StartService(settings)
        ' The service is addressed by the machine's DNS name rather than by loopback.
        Dim host = $"{Dns.GetHostName()}:"
        With settings.Connections
            Using web As New WebClient
                ' The HTTP answer is the profile name as a JSON string, quotes included.
                Assert.Equal("""Studio""", web.DownloadString($"http://{host}{ .ServiceHostHttpPort}{ .ServiceBasePath}/SettingsGetProfileName"))
            End Using
            ' The second binding argument turns on a reliable session.
            Dim factory As New DuplexChannelFactory(Of IPlayoutDuplexSvc)(New InstanceContext(New PlayoutSvcSubscriberTests.Client), New NetTcpBinding(SecurityMode.None, True), $"net.tcp://{host}{ .ServiceHostNetTcpPort}{ .ServiceBasePath}")
            Dim proxy = factory.CreateChannel()
            Assert.Equal(IPlayoutDuplexSvc.ReturnCodeEnum.Success, proxy.Ping())
            ' A client that has not subscribed is refused the QAE events.
            Assert.Equal(IPlayoutDuplexSvc.ReturnCodeEnum.SubscriberNotFound, proxy.RequestStartQaeEvents())
            factory.Close()
        End With

        ' The probe runs in its own ServiceHost on its own port, apart from the playout service.
        Dim address = $"net.tcp://127.0.0.1:{FreePort()}/probe"
        Dim probeHost As New ServiceHost(New SubscribeProbe With {.Host = _Host})
        probeHost.AddServiceEndpoint(GetType(PlayoutSvcSubscriberTests.ISubscribeProbe), New NetTcpBinding(SecurityMode.None), address)
        probeHost.Open()
        Try
            Dim client As New PlayoutSvcSubscriberTests.Client
            Dim probeFactory As New DuplexChannelFactory(Of PlayoutSvcSubscriberTests.ISubscribeProbe)(New InstanceContext(client), New NetTcpBinding(SecurityMode.None), address)
            probeFactory.CreateChannel().Subscribe()
            ' The song plays; Auto becomes a pause at its end.
            Assert.True(qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.User))
            Assert.True(qae.ToggleMode())
            Dim played As IPlayoutSvcCallback.QaeCallbackParams = Nothing
            ' Waits up to 30 seconds, the song's length, for the first QAE event sent to the
            ' subscriber.
            Assert.True(client.QaeEvents.TryTake(played, TimeSpan.FromSeconds(30)))
            ' Each field is compared as a string: the current item's reference, QAE index 0, and
            ' PauseWaiting as its integer value.
            Assert.Equal({CStr(qae.CurrentItem.LogItem.Reference), "0", CStr(CInt(DbCoreShared.QaeModeEnum.PauseWaiting))}, {played.ItemReference, CStr(played.QaeIndex), CStr(played.QaeMode)})
            qae.TerminateQae()
            _Host.ShutdownListeners()
            ' ShutdownListeners has to tell the subscriber that the service is ending and then
            ' empty the subscriber list.
            Assert.True(client.Terminating.Wait(TimeSpan.FromSeconds(30)))
            Assert.Empty(_Host.ServiceSubscribers)
            ' The channel is aborted rather than closed, since the service side has already gone.
            probeFactory.Abort()
        Finally
            probeHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub TheSettingsAreSentOverNetTcp()
        Dim settings = NewSettings()
        StartService(settings)
        With settings.Connections
            Dim factory As New DuplexChannelFactory(Of IPlayoutDuplexSvc)(New InstanceContext(New PlayoutSvcSubscriberTests.Client), New NetTcpBinding(SecurityMode.None, True), $"net.tcp://{Dns.GetHostName()}:{ .ServiceHostNetTcpPort}{ .ServiceBasePath}")
            Dim proxy = factory.CreateChannel()
            ' Data contracts: the station's settings arrive as read, though no constructor runs on this side.
            Assert.Equal(2, proxy.SettingsGetStationSettings().NowPlaying.NumberHoursToCheck)
            Assert.NotNull(proxy.SettingsGetDatabaseSettings())
            factory.Close()
        End With
    End Sub

    <Fact>
    Public Sub ASubscriberNotHeardFromIsDropped()
        Dim settings = NewSettings()
        ' With a zero time-out, any subscriber is already overdue at the first check.
        settings.Connections.SubscriberTimeout = TimeSpan.Zero
        ' Nothing is passed for the database, engine and SmartInfo engine; the listeners and the
        ' subscriber list work without them.
        _Host = New PlayoutSvcHost(settings, Nothing, Nothing, Nothing)
        Assert.True(_Host.StartupListeners(True))
        Dim address = $"net.tcp://127.0.0.1:{FreePort()}/probe"
        Dim probeHost As New ServiceHost(New SubscribeProbe With {.Host = _Host})
        probeHost.AddServiceEndpoint(GetType(PlayoutSvcSubscriberTests.ISubscribeProbe), New NetTcpBinding(SecurityMode.None), address)
        probeHost.Open()
        Try
            Dim probeFactory As New DuplexChannelFactory(Of PlayoutSvcSubscriberTests.ISubscribeProbe)(New InstanceContext(New PlayoutSvcSubscriberTests.Client), New NetTcpBinding(SecurityMode.None), address)
            probeFactory.CreateChannel().Subscribe()
            Assert.Single(_Host.ServiceSubscribers)
            ' The check timer (every 10 s) drops it: it never pings within the subscriber time-out.
            Assert.True(Threading.SpinWait.SpinUntil(Function() _Host.ServiceSubscribers.Count = 0, TimeSpan.FromSeconds(30)))
            probeFactory.Abort()
        Finally
            probeHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub NoListenerStartsWhenBothAreOff()
        Dim settings As New PlayoutSettings
        Assert.True(settings.LoadProfile("Studio", False))
        settings.Connections.ServiceHostNetTcpEnabled = False
        settings.Connections.ServiceHostHttpEnabled = False
        ' StartupListeners returns False when neither listener is enabled.
        Assert.False(New PlayoutSvcHost(settings, Nothing, Nothing, Nothing).StartupListeners(True))
    End Sub

End Class

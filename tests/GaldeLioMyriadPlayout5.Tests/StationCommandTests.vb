Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

''' <summary>
''' 006's command areas that work on an open station: the Application prepared as its
''' StartApplicationAsync does (on the SQL Server and Windows-audio stand-ins, local players),
''' station "North" opened with OpenStation, and scripts run through the executioner.
''' </summary>
Public Class StationCommandTests
    Implements IDisposable

    ''' <summary>
    ''' Reaches Application's public and non-public instance members; used by Member, SetMember and
    ''' CallMember to set up and drive the application as it would at start.
    ''' </summary>
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    ''' <summary>
    ''' A new folder name for each test-class instance; it holds the wave files and the favourites
    ''' sets and is deleted in Dispose.
    ''' </summary>
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "stationcmd-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Radio As StationTestDatabase
    ''' <summary>
    ''' Typed as Object so calls such as _App.SharedSettings and _App.LoadHardwareManager() bind
    ''' late at run time.
    ''' </summary>
    Private ReadOnly _App As Object
    Private ReadOnly _Database As MyriadDatabase
    ''' <summary>
    ''' The start of the next UTC hour, e.g. at 14:25 UTC today this is today 15:00 UTC; log hours
    ''' written there lie ahead of the QAE.
    ''' </summary>
    Private ReadOnly _NextHour As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour + 1)

    ''' <summary>
    ''' The order matters: settings before the media engine, the engine's settings before the
    ''' database, the database before the location id, and the hardware manager before the
    ''' favourites model that is handed it.
    ''' </summary>
    Public Sub New()
        LicensingTestSetup.UseTestRegistry()
        _Radio = New StationTestDatabase
        _App = New Application()
        Dim profile = "Station-" & Guid.NewGuid().ToString("N")
        ' Enlist=false keeps the connections out of any ambient transaction.
        Dim connection = _Radio.Server.ConnectionString() & ";Enlist=false"
        Dim settings As New SharedSettings With {.ProfileName = profile}
        settings.FileLocations.Data = _Folder
        settings.FileLocations.SqlConnectionSettings = New SqlConnectionSettings(connection)
        _App.SharedSettings = settings
        SetMember("PlayoutSettings", New PlayoutSettings)
        ' Creates the engine with local players that _App.MediaEngine then returns; the reflected
        ' call's Boolean result must be True.
        Assert.True(CallMember("CreateSharedMediaEngine", profile, MediaEngine.PlayerTypeEnum.Local, ""))
        Dim engine As MediaEngine = _App.MediaEngine
        _Database = New MyriadDatabase(engine.Settings, settings.FileLocations)
        ' Suppress runs the open and the location lookup outside any ambient transaction.
        Using New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Assert.True(_Database.OpenDatabase("Radio", connection, True, True))
            ' The location id for this machine and the unique profile name; it is copied to the
            ' database at the next step so later rows (control, play logs) carry it.
            settings.LocationId = _Database.GetLocationId(Environment.MachineName, profile, True)
        End Using
        _Database.LocationId = settings.LocationId
        SetMember("MyriadDatabase", _Database)
        SetMember("CommandProcessor", New Processor)
        _App.LoadHardwareManager()
        _App.Favourites = New FavouritesModel(_Database) With {.AppCallback = _App, .SharedSettings = settings, .MediaEngine = engine, .HardwareManager = Member("HardwareManager")}
        ' No playout service: it would need ports of its own.
        Member("AllowedFeatures").ServiceHost = False
        ' Created before WriteMedia writes the wave files into it.
        Directory.CreateDirectory(_Folder)
        ' 2001 lasts one second and 2002 thirty, so a 2002 player is still playing when the tests
        ' check its state.
        WriteMedia(2001, "Jingle", 1)
        WriteMedia(2002, "Song", 30)
    End Sub

    ''' <summary>
    ''' Players and the hardware manager are stopped before the database and the folder holding
    ''' their media are removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CType(_App.MediaEngine, MediaEngine).TerminatePlayers()
        Member("HardwareManager").StopHardwareManager()
        _Radio.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>
    ''' GetProperty returns Nothing for an unknown name, so a mistyped name fails with a
    ''' NullReferenceException at GetValue.
    ''' </summary>
    Private Function Member(name As String) As Object
        Return GetType(Application).GetProperty(name, Members).GetValue(_App)
    End Function

    Private Sub SetMember(name As String, value As Object)
        GetType(Application).GetProperty(name, Members).SetValue(_App, value)
    End Sub

    ''' <summary>
    ''' The method is found by name only; args must match its parameters in count and type or Invoke
    ''' throws.
    ''' </summary>
    Private Function CallMember(name As String, ParamArray args As Object()) As Object
        Return GetType(Application).GetMethod(name, Members).Invoke(_App, args)
    End Function

    ''' <summary>
    ''' A media item whose audio is that many seconds of silence.
    ''' </summary>
    Private Sub WriteMedia(mediaId As Integer, title As String, seconds As Integer)
        ' 192000 bytes for each second, e.g. 30 seconds gives 5,760,000 bytes of data.
        Dim wave = Path.Combine(_Folder, $"{mediaId}.wav"), size = 192000 * seconds
        Using writer As New BinaryWriter(File.Create(wave))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' Each value is written as a four-byte little-endian integer; the first is 36 plus the
            ' data size, e.g. 192036 for one second.
            writer.Write({36 + size, &H45564157, &H20746D66, 16, &H20001, 48000, 192000, &H100004, &H61746164, size}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
            ' The data block is all zero bytes, size bytes long.
            writer.Write(New Byte(size - 1) {})
        End Using
        ' The media item points at the wave file and its duration equals the seconds written.
        Assert.True(_Database.Media.WriteItem(New MediaItem(mediaId, title, TimeSpan.FromSeconds(seconds)) With {.MediaLocation = wave}))
    End Sub

    ''' <summary>
    ''' A log hour of the station holding these media items, a minute apart.
    ''' </summary>
    Private Sub WriteLogHour(hour As Date, ParamArray mediaIds As Integer())
        ' The hour row is written before its items; @p0 is the hour.
        _Radio.Execute("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (1, @p0, 0)", hour)
        For i = 0 To mediaIds.Length - 1
            ' Parameters go by position: @p0 is the item's reference time (hour plus i minutes),
            ' @p1 its LogItemSequence for index i, @p2 the media id; e.g. three ids give items 0,
            ' 1 and 2 at :00, :01 and :02.
            _Radio.Execute("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) VALUES (1, @p1, 0, 0, @p2, 'Item', @p0)",
                           hour.AddMinutes(i), New LogItemSequence(hour, i).Value, mediaIds(i))
        Next
    End Sub

    Private Function Count(sql As String, ParamArray values As Object()) As Integer
        ' Reads the Radio database directly, so a count sees what the application wrote; values
        ' bind as @p0, @p1 … in order, and the first column of the first row is returned.
        Using connection As New SqlConnection(_Radio.Server.ConnectionString("Radio") & ";Enlist=false"), command As New SqlCommand(sql, connection)
            connection.Open()
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            Return CInt(command.ExecuteScalar())
        End Using
    End Function

    Private Shared Function Run(script As String) As PerformResult
        ' Each script runs on a new Executioner and Processor as an inline command; tests read the
        ' result's Result, ReturnValue or Message.
        Return New Executioner(New Processor()).PerformCommandInternal(script, "", ProcessorBase.CommandSourceEnum.Inline, 0, True)
    End Function

    ''' <summary>
    ''' Opens station 1 as 006 does, runs the test on it, and closes it again on this thread.
    ''' </summary>
    Private Sub OnStation(test As Action(Of ActiveStationInfo))
        ' OpenStation must succeed, and the station is then found as ActiveStations(1).
        Assert.True(CallMember("OpenStation", _Database.Stations(1), Nothing))
        Dim station As ActiveStationInfo = _App.ActiveStations(1)
        Try
            test(station)
        Finally
            ' CloseStation runs even when the test fails; the check for no open stations after it
            ' is reached only when the test passed.
            Assert.True(CallMember("CloseStation", station, Application.CloseStationReasonEnum.Command, False))
        End Try
        Assert.Empty(_App.ActiveStations)
    End Sub

    ''' <summary>The player that plays (or pauses) the media item.</summary>
    Private Function Player(mediaId As Integer) As MediaPlayerBase
        ' Looks for a running player of that media item; it can be Nothing, hence the ?. in the
        ' tests.
        Return CType(_App.MediaEngine, MediaEngine).MediaPlayers.GetPlayerByMediaId(mediaId, 0, MediaPlayerState.StatusEnum.Running)
    End Function

    <Fact>
    Public Sub QaeChangesModeAndGoes()
        ' Two 30-second items in the coming hour give the QAE something to play on Go.
        WriteLogHour(_NextHour, 2002, 2002)
        OnStation(Sub(station)
                      Assert.Equal("Standby", Run("Qae.GetMode(1)").ReturnValue)
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.ChangeMode(1,Pause)").Result)
                      Assert.Equal("Pause", Run("Qae.GetMode(1)").ReturnValue)
                      ' An unknown mode name gives MandatoryParameterMissing, not a failure of the
                      ' command.
                      Assert.Equal(PerformResult.ResultEnum.MandatoryParameterMissing, Run("Qae.ChangeMode(1,Sideways)").Result)
                      ' As the help's example: station 0 is the open one.
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.Go(0)").Result)
                      Assert.Equal("Go", Run("Qae.GetMode(1)").ReturnValue)
                      ' After Go the current item is the hour's first, whose reference is
                      ' LogItemSequence(hour, 0).
                      Assert.Equal(New LogItemSequence(_NextHour, 0).Value, station.Qae.CurrentItem.LogItem.Reference)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, Player(2002)?.State.Status)
                  End Sub)
    End Sub

    <Fact>
    Public Sub PlayersPlayAnItemOfTheDatabase()
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("Players.PlayItem(1,0,2002)").Result)
                      Dim playing = Player(2002)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, playing?.State.Status)
                      ' GetStatus returns a JSON array of players; the single entry whose
                      ' PlayerIndex is the playing player's Reference is checked.
                      Dim status = Newtonsoft.Json.Linq.JArray.Parse(Run("Players.GetStatus(1)").ReturnValue).Single(Function(p) CInt(p("PlayerIndex")) = playing.Reference)
                      Assert.Equal("2002 Playing", $"{status("MediaId")} {status("Status")}")
                      ' Media 2999 was never written, so playing it fails.
                      Assert.Equal(PerformResult.ResultEnum.Failed, Run("Players.PlayItem(1,0,2999)").Result)
                  End Sub)
    End Sub

    <Fact>
    Public Sub TheNowPlayingOfTheHelpsExampleIsSet()
        Dim example = "[{""ItemTitle"": ""Currently Playing Song"",""Artists"": [""My First Artist""],""MediaId"": 1234,""ItemType"": ""Song""},{""ItemTitle"": ""Coming up next Link"",""Artists"": [""My Production Company""],""MediaId"": 5678,""ItemType"": ""Link""}]"
        ' The help text must hold the example verbatim, so the test runs the documented example
        ' itself.
        Assert.Contains($"Json Example: ""{example}""", Processor.GetAvailableCommandsText())
        OnStation(Sub(station)
                      Dim r = Run($"OnAir.SetNowPlayingSimple(1,""{example}"")")
                      Assert.True(r.Result = PerformResult.ResultEnum.Success, r.Message)
                      Dim items = Newtonsoft.Json.Linq.JArray.Parse(Run("OnAir.GetNowPlayingSimple(1)").ReturnValue)
                      ' Each item's title and type joined by a space, in order.
                      Assert.Equal({"Currently Playing Song Song", "Coming up next Link Link"}, items.Select(Function(i) $"{i("ItemTitle")} {i("ItemType")}"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub OnAirControlIsTakenAndGivenBack()
        OnStation(Sub(station)
                      Assert.Equal("released", Run("OnAir.GetControlStatus(1)").ReturnValue)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                      Assert.Equal("controlled", Run("OnAir.GetControlStatus(1)").ReturnValue)
                      ' Control is kept as an OnAirControl row naming this location as controller.
                      Assert.Equal(1, Count("SELECT COUNT(*) FROM [OnAirControl] WHERE [StationId] = 1 AND [ControllerLocationId] = @p0", _Database.LocationId))
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.ReleaseControl(1)").Result)
                      Assert.Equal("released", Run("OnAir.GetControlStatus(1)").ReturnValue)
                  End Sub)
    End Sub

    <Fact>
    Public Sub AFavouriteOfTheSharedSetPlays()
        WriteStudioSet(2002, "Song")
        OnStation(Sub(station)
                      ' The set has only favourite 1, so favourite 2 is reported as out of range.
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("Favourite.PlayItem(-1,1)").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, Player(2002)?.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.specified_playerIndex_not_in_range, Run("Favourite.PlayItem(-1,2)").Result)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Writes a shared favourites set whose favourite 1 plays the item, as the sets are kept in
    ''' the shared "Favourites" folder, and has the favourites load it.
    ''' </summary>
    Private Sub WriteStudioSet(mediaId As Integer, caption As String)
        ' A shared set owned by 1, titled "Studio".
        Dim studio As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedType, _Database, 1) With {.Title = "Studio"}
        studio.FavouritesList.Add(New FavouriteItemViewModel With {.Index = 1, .MediaId = mediaId, .Caption = caption})
        Directory.CreateDirectory(Path.Combine(_Folder, "Favourites"))
        ' Written under the data folder's Favourites folder, from which LoadAllSets then reads the
        ' sets.
        Using stream = File.Create(Path.Combine(_Folder, "Favourites", "studio.xml"))
            Call New System.Runtime.Serialization.DataContractSerializer(GetType(FavouritesSet)).WriteObject(stream, studio)
        End Using
        CType(_App.Favourites, FavouritesModel).LoadAllSets()
    End Sub

    ''' <summary>
    ''' The X-keys keypad (its stand-in) as 006 loads it at start: its keys act on the open station
    ''' and the favourites, and its lamps follow them and the media engine.
    ''' </summary>
    <Fact>
    Public Sub KeypadKeysActAndTheirLampsLight()
        ' These settings must be on before LoadXKeysHandlerAsync runs, or the keypad handler is
        ' not loaded as tested.
        Dim connections = CType(Member("PlayoutSettings"), PlayoutSettings).Connections
        connections.XKeysSupportEnabled = True
        connections.XKeysShowEmptyFavourites = True
        Dim loaded As Task(Of Boolean) = CallMember("LoadXKeysHandlerAsync")
        Assert.True(loaded.Wait(MixerTests.Wait) AndAlso loaded.Result)
        ' The first enumerated device is the keypad the handler drives.
        Dim keypad As PIEHid32Net.PIEDevice = PIEHid32Net.PIEDevice.EnumeratePIE()(0)
        ' A press is key down then key up; Stop below is held instead.
        Dim press = Sub(column As Integer, row As Integer)
                        keypad.SetKey(column, row, True)
                        keypad.SetKey(column, row, False)
                    End Sub
        Dim sources As New Concurrent.ConcurrentQueue(Of String)
        ' Collects the SourceReference of every other-device line event, so the last one can be
        ' checked after Stop.
        AddHandler CType(Member("HardwareManager"), Hardware.HardwareManager).OtherDeviceLineEvent, Sub(s, e) sources.Enqueue(e.SourceReference)
        WriteStudioSet(2001, "Jingle")
        ' Three 30-second items, so one plays, another is cued and a third stays behind.
        WriteLogHour(_NextHour, 2002, 2002, 2002)
        Try
            OnStation(Sub(station)
                          ' Polls a condition for up to MixerTests.Wait and fails the test if it
                          ' never holds.
                          Dim until = Sub(condition As Func(Of Boolean)) Assert.True(Threading.SpinWait.SpinUntil(condition, MixerTests.Wait))
                          ' Favourite 1 is assigned, favourite 2 empty; the recorder is stopped.
                          Assert.Equal({1, 0, 1, 1}, {keypad.Lamp(3, 3, 0), keypad.Lamp(3, 4, 0), keypad.Lamp(3, 4, 1), keypad.Lamp(9, 0, 0)})
                          ' Log Start: the QAE runs the log, its first item waiting for Go (Next's Cue lamp).
                          press(0, 3)
                          until(Function() station.Qae.GetState() = DbCoreShared.QaeModeEnum.Auto AndAlso keypad.Lamp(9, 7, 0) = 1)
                          ' Next: the item plays (Next's CipOverride lamp, its player's Play lamp), the next is cued.
                          press(8, 6)
                          Dim playing = Player(2002)
                          Assert.NotNull(playing)
                          ' Player lamps sit on row 0 in column pairs per player: e.g. a playing
                          ' player with Reference 2 lights column (2 − 1) × 2 + 1 = 3.
                          until(Function() keypad.Lamp(8, 6, 1) = 1 AndAlso keypad.Lamp(8, 6, 0) = 0 AndAlso keypad.Lamp((playing.Reference - 1) * 2 + 1, 0, 1) = 1)
                          ' Finds the cued 2002 player, given the playing one's reference; a cued
                          ' player with Reference 1 would light column 0.
                          Dim cued = CType(_App.MediaEngine, MediaEngine).MediaPlayers.GetPlayerByMediaId(2002, playing.Reference, MediaPlayerState.StatusEnum.Cued)
                          until(Function() keypad.Lamp((cued.Reference - 1) * 2, 0, 0) = 1)
                          ' Favourite 1 plays its jingle.
                          press(3, 3)
                          Assert.Equal(MediaPlayerState.StatusEnum.Playing, Player(2001)?.State.Status)
                          ' Back: the QAE's first item goes.
                          press(8, 5)
                          ' After Back the first item's player is no longer playing.
                          until(Function() playing.State.Status <> MediaPlayerState.StatusEnum.Playing)
                          ' Stop, held until it acts: the QAE stops; the held key told its own name.
                          keypad.SetKey(8, 4, True)
                          until(Function() station.Qae.GetState() = DbCoreShared.QaeModeEnum.Standby)
                          keypad.SetKey(8, 4, False)
                          Assert.Equal("XKeys(8,4)", sources.Last())
                      End Sub)
        Finally
            ' The keypad handler is shut down even when the test fails.
            CType(Member("XKeysHandler"), XkeysConnection).Shutdown()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the test with the program's local time zone set to this one (as TZ sets it), then
    ''' sets the zone back.
    ''' </summary>
    Private Shared Sub InZone(zone As String, test As Action)
        ' The old TZ is kept so it can be put back.
        Dim before = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", zone)
        ' The cached local zone is cleared so TimeZoneInfo.Local is read again under the new TZ;
        ' the next check proves the zone took effect.
        TimeZoneInfo.ClearCachedData()
        Try
            Assert.Equal(zone, TimeZoneInfo.Local.Id)
            test()
        Finally
            ' If TZ was unset, before is Nothing and setting Nothing removes the variable again.
            Environment.SetEnvironmentVariable("TZ", before)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub LogHoursAreCopiedAndDeleted()
        ' A fixed hour well ahead of now, with the QAE running nothing in it.
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        ' 09:00 holds two items, 07:00 two and 08:00 one.
        WriteLogHour(nine, 2001, 2002)
        WriteLogHour(nine.AddHours(-2), 2001, 2002)
        WriteLogHour(nine.AddHours(-1), 2001)
        ' Counts the items whose sequence lies from the hour's first sequence up to one below the
        ' next hour's first.
        Dim itemsAt = Function(hour As Date) Count("SELECT COUNT(*) FROM [LogItems] WHERE [StationId] = 1 AND [ItemSequence] BETWEEN @p0 AND @p1",
                                                   New LogItemSequence(hour, 0).Value, New LogItemSequence(hour.AddHours(1), 0).Value - 1)
        OnStation(Sub(station)
                      ' Copying 09:00 UTC to 10:00 UTC gives the new hour its two items.
                      Assert.Equal(PerformResult.ResultEnum.Ok, Run("Log.CopyHour(1,2030-01-01T09:00:00Z,1,2030-01-01T10:00:00Z)").Result)
                      Assert.Equal(2, itemsAt(nine.AddHours(1)))
                      ' A second copy onto an hour that now exists is refused with a message.
                      Assert.Contains("already exist", Run("Log.CopyHour(1,2030-01-01T09:00:00Z,1,2030-01-01T10:00:00Z)").Message)
                      Assert.Equal(PerformResult.ResultEnum.Ok, Run("Log.DeleteHour(1,2030-01-01T10:00:00Z)").Result)
                      Assert.Equal(0, itemsAt(nine.AddHours(1)))
                      ' A time that cannot be parsed gives InvalidParameters.
                      Assert.Equal(PerformResult.ResultEnum.InvalidParameters, Run("Log.DeleteHour(1,soon)").Result)
                      ' Hours given in local time: in Berlin 08:00 is 07:00 UTC, whose two items
                      ' alone go to 13:00 (12:00 UTC), which is then taken.
                      InZone("Europe/Berlin", Sub()
                                                  ' Times without Z are read in the local zone set by
                                                  ' InZone.
                                                  Assert.Equal(PerformResult.ResultEnum.Ok, Run("Log.CopyHour(1,2030-01-01T08:00:00,1,2030-01-01T13:00:00)").Result)
                                                  Assert.Contains("already exist", Run("Log.CopyHour(1,2030-01-01T08:00:00,1,2030-01-01T13:00:00)").Message)
                                              End Sub)
                      Assert.Equal(2, itemsAt(nine.AddHours(3)))
                  End Sub)
    End Sub

    ''' <summary>
    ''' Enables station 1's link of those settings ("Split." or "Ocp.") to the listening server.
    ''' </summary>
    Private Sub PointLinkAt(prefix As String, server As TcpListener)
        ' Each "name=value" is split, and the name gets the prefix, e.g. "Split.ComputerPort" with
        ' the listener's port.
        For Each setting In {"IsEnabled=True", "ComputerAddress=127.0.0.1", $"ComputerPort={CType(server.LocalEndpoint, IPEndPoint).Port}"}.Select(Function(s) s.Split("="c))
            _Radio.Execute("INSERT INTO [StationSettings] ([StationId], [Name], [Value]) VALUES (1, @p0, @p1)", prefix & setting(0), setting(1))
        Next
    End Sub

    <Fact>
    Public Sub AnAdvertBreakPlaysOnTheMyriadNetwork()
        ' Port 0 lets the system pick a port; the listener stays open for the link to connect to.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        PointLinkAt("Split.", server)
        Try
            OnStation(Sub(station)
                          ' Without control the split command is refused.
                          Assert.Contains("does not have control", Run("Splits.PlaySplitGroup(1,3)").Message)
                          Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                          ' As the main window does for an opened station: the link connects while this location has control.
                          With station.Network
                              Assert.True(.Settings.EffectiveEnabled AndAlso .OnAirControl.IsController)
                              ' Releasing first, then requesting, makes the link connect with the
                              ' settings just written.
                              .ReleaseConnection()
                              .RequestConnection(False)
                          End With
                          Dim accept = server.AcceptTcpClientAsync()
                          Assert.True(accept.Wait(MixerTests.Wait), "no connection")
                          Using client = accept.Result, stream = client.GetStream()
                              stream.ReadTimeout = CInt(MixerTests.Wait.TotalMilliseconds)
                              ' Messages are ASCII ending in a zero byte, so the count is the
                              ' line's length plus one.
                              Dim send = Sub(line As String) stream.Write(Text.Encoding.ASCII.GetBytes(line & vbNullChar), 0, line.Length + 1)
                              ' Reads bytes until a zero byte or the end of the stream (ReadByte
                              ' gives −1), and returns what came before.
                              Dim receive = Function() As String
                                                Dim bytes As New Text.StringBuilder
                                                Dim b = stream.ReadByte()
                                                Do While b > 0
                                                    bytes.Append(ChrW(b))
                                                    b = stream.ReadByte()
                                                Loop
                                                Return bytes.ToString()
                                            End Function
                              ' The handshake: the server greets, the link answers "HELLO 1", the
                              ' server confirms, and only then is the link connected.
                              send("+CONNECTED test server")
                              Assert.Equal("HELLO 1", receive())
                              send("+CONFIRMED")
                              Assert.True(Threading.SpinWait.SpinUntil(Function() station.Network.IsConnected, MixerTests.Wait))
                              Assert.Equal(PerformResult.ResultEnum.Success, Run("Splits.PlayAdvertBreak(1,2030-01-01T09:30:00Z)").Result)
                              Dim message As String
                              ' Queries starting "GET " that the link sends are skipped until the
                              ' play command arrives.
                              Do
                                  message = receive()
                              Loop While message.StartsWith("GET ")
                              Assert.Equal("LOG PLAY 2030-01-01T09:30:00Z", message)
                              Assert.Equal(PerformResult.ResultEnum.Success, Run("Splits.PlaySplitGroup(1,3)").Result)
                              Assert.Equal("CG PLAY 3", receive())
                          End Using
                      End Sub)
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A station that takes on-air control when it opens (Exclusive): its OCP and Myriad Network
    ''' links connect to their peers, which are told the current and next items as the QAE plays on.
    ''' </summary>
    <Fact>
    Public Sub TheLinksOfAStationInControlFollowItsQae()
        ' Exclusive makes the station take control when it opens, so its links may connect without
        ' RequestControl.
        CType(Member("PlayoutSettings"), PlayoutSettings).OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Exclusive
        Dim servers = {New TcpListener(IPAddress.Loopback, 0), New TcpListener(IPAddress.Loopback, 0)}
        For i = 0 To 1
            servers(i).Start()
            ' servers(0) takes the "Split." link and servers(1) the "Ocp." link.
            PointLinkAt({"Split.", "Ocp."}(i), servers(i))
        Next
        ' Items 2002, 2001, 2002, so after two Go's the current item is 2001 and the next 2002.
        WriteLogHour(_NextHour, 2002, 2001, 2002)
        Try
            OnStation(Sub(station)
                          ' As the main window does when it adds the opened station's tab (LoadStationSettings).
                          For Each link As MyriadNetConnectionBase In {station.Network, station.Ocp}
                              link.ReleaseConnection()
                              If link.Settings.EffectiveEnabled And link.OnAirControl.IsController Then link.RequestConnection(False)
                          Next
                          Using network As New NetworkLinkTests.Peer(servers(0)), ocp As New NetworkLinkTests.Peer(servers(1))
                              ' Both peers are sent the same queries on connecting.
                              Assert.Equal("GET CGR INS/GET CG INS,INUSE", network.Confirm(1))
                              Assert.Equal("GET CGR INS/GET CG INS,INUSE", ocp.Confirm(1))
                              Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.ChangeMode(1,Pause)").Result)
                              Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.Go(1)").Result)
                              Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.Go(1)").Result)
                              ' After the second Go each peer is told the current and next items.
                              Assert.Equal("SET LOG CURRENTITEMS,2001|Item,2002|Item", network.Receive())
                              Assert.Equal("SET LOG CURRENTITEMS,2001|Item,2002|Item", ocp.Receive())
                          End Using
                      End Sub)
        Finally
            Array.ForEach(servers, Sub(server) server.Stop())
        End Try
    End Sub

    <Fact>
    Public Sub LegacyOneLinersGoTheLogAndPauseAPlayer()
        WriteLogHour(_NextHour, 2002, 2002)
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.ChangeMode(1,Pause)").Result)
                      ' Legacy one-line commands give Success rather than CommandCompleted.
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("LOG GO").Result)
                      Dim playing = Player(2002)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, playing?.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run($"PLAYER PAUSE {playing.Reference}").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Paused, playing.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run($"PLAYER PLAY {playing.Reference}").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, playing.State.Status)
                      ' A request on a stopped (idle) player starts its preview at once.
                      Dim idle = CType(_App.MediaEngine, MediaEngine).MediaPlayers.Players.Values.First(Function(p) p.State.Status = MediaPlayerState.StatusEnum.Idle)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run($"PLAYER PREVIEWMODE {idle.Reference},REQUEST").Result)
                      Assert.True(idle.PreviewMode)
                  End Sub)
    End Sub

    <Fact>
    Public Sub APlayedItemIsLoggedWithTheLocationUserAndOnAirControl()
        ' The user whose login name the play log must carry.
        SetMember("CurrentUser", New MyriadUser With {.LoginName = "anna"})
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("Players.PlayItem(1,0,2001)").Result)
                      ' The play log is polled every 200 ms for up to a minute, since it is
                      ' written some time after the item plays.
                      Dim deadline = Date.UtcNow.AddMinutes(1)
                      Do Until Count("SELECT COUNT(*) FROM [PlayLogs] WHERE [MediaId] = 2001 AND [StationId] = 1 AND [PlayedLocationId] = @p0 AND [MyriadLoginName] = 'anna' AND [OnAirMode] = @p1",
                                     _Database.LocationId, CInt(PlayLogItem.OnAirModeFlags.Controller)) = 1
                          Assert.True(Date.UtcNow < deadline, "no play log")
                          Threading.Thread.Sleep(200)
                      Loop
                  End Sub)
        ' Closing the station gave up its control.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM [OnAirControl] WHERE [ControllerLocationId] = @p0", _Database.LocationId))
    End Sub

    <Fact>
    Public Sub TerminatingAStationsOwnEngineKeepsTheSharedEngine()
        ' TerminateMediaEngine given another engine must leave the shared one in place.
        Dim sharedEngine As MediaEngine = _App.MediaEngine
        _App.TerminateMediaEngine(New MediaEngine)
        Assert.Same(sharedEngine, _App.MediaEngine)
    End Sub

End Class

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

    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "stationcmd-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Radio As StationTestDatabase
    Private ReadOnly _App As Object
    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _NextHour As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour + 1)

    Public Sub New()
        LicensingTestSetup.UseTestRegistry()
        _Radio = New StationTestDatabase
        _App = New Application()
        Dim profile = "Station-" & Guid.NewGuid().ToString("N")
        Dim connection = _Radio.Server.ConnectionString() & ";Enlist=false"
        Dim settings As New SharedSettings With {.ProfileName = profile}
        settings.FileLocations.Data = _Folder
        settings.FileLocations.SqlConnectionSettings = New SqlConnectionSettings(connection)
        _App.SharedSettings = settings
        SetMember("PlayoutSettings", New PlayoutSettings)
        Assert.True(CallMember("CreateSharedMediaEngine", profile, MediaEngine.PlayerTypeEnum.Local, ""))
        Dim engine As MediaEngine = _App.MediaEngine
        _Database = New MyriadDatabase(engine.Settings, settings.FileLocations)
        Using New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Assert.True(_Database.OpenDatabase("Radio", connection, True, True))
            settings.LocationId = _Database.GetLocationId(Environment.MachineName, profile, True)
        End Using
        _Database.LocationId = settings.LocationId
        SetMember("MyriadDatabase", _Database)
        SetMember("CommandProcessor", New Processor)
        _App.LoadHardwareManager()
        _App.Favourites = New FavouritesModel(_Database) With {.AppCallback = _App, .SharedSettings = settings, .MediaEngine = engine, .HardwareManager = Member("HardwareManager")}
        ' No playout service: it would need ports of its own.
        Member("AllowedFeatures").ServiceHost = False
        Directory.CreateDirectory(_Folder)
        WriteMedia(2001, "Jingle", 1)
        WriteMedia(2002, "Song", 30)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CType(_App.MediaEngine, MediaEngine).TerminatePlayers()
        Member("HardwareManager").StopHardwareManager()
        _Radio.Dispose()
        Directory.Delete(_Folder, True)
    End Sub

    Private Function Member(name As String) As Object
        Return GetType(Application).GetProperty(name, Members).GetValue(_App)
    End Function

    Private Sub SetMember(name As String, value As Object)
        GetType(Application).GetProperty(name, Members).SetValue(_App, value)
    End Sub

    Private Function CallMember(name As String, ParamArray args As Object()) As Object
        Return GetType(Application).GetMethod(name, Members).Invoke(_App, args)
    End Function

    ''' <summary>
    ''' A media item whose audio is that many seconds of silence.
    ''' </summary>
    Private Sub WriteMedia(mediaId As Integer, title As String, seconds As Integer)
        Dim wave = Path.Combine(_Folder, $"{mediaId}.wav"), size = 192000 * seconds
        Using writer As New BinaryWriter(File.Create(wave))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write({36 + size, &H45564157, &H20746D66, 16, &H20001, 48000, 192000, &H100004, &H61746164, size}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
            writer.Write(New Byte(size - 1) {})
        End Using
        Assert.True(_Database.Media.WriteItem(New MediaItem(mediaId, title, TimeSpan.FromSeconds(seconds)) With {.MediaLocation = wave}))
    End Sub

    ''' <summary>
    ''' A log hour of the station holding these media items, a minute apart.
    ''' </summary>
    Private Sub WriteLogHour(hour As Date, ParamArray mediaIds As Integer())
        _Radio.Execute("INSERT INTO [LogHours] ([StationId], [HourStartDateTimeUtc], [AdvertsMerged]) VALUES (1, @p0, 0)", hour)
        For i = 0 To mediaIds.Length - 1
            _Radio.Execute("INSERT INTO [LogItems] ([StationId], [ItemSequence], [ItemType], [ItemStatus], [MediaId], [ItemTitle], [ReferenceDateTimeUtc]) VALUES (1, @p1, 0, 0, @p2, 'Item', @p0)",
                           hour.AddMinutes(i), New LogItemSequence(hour, i).Value, mediaIds(i))
        Next
    End Sub

    Private Function Count(sql As String, ParamArray values As Object()) As Integer
        Using connection As New SqlConnection(_Radio.Server.ConnectionString("Radio") & ";Enlist=false"), command As New SqlCommand(sql, connection)
            connection.Open()
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            Return CInt(command.ExecuteScalar())
        End Using
    End Function

    Private Shared Function Run(script As String) As PerformResult
        Return New Executioner(New Processor()).PerformCommandInternal(script, "", ProcessorBase.CommandSourceEnum.Inline, 0, True)
    End Function

    ''' <summary>
    ''' Opens station 1 as 006 does, runs the test on it, and closes it again on this thread.
    ''' </summary>
    Private Sub OnStation(test As Action(Of ActiveStationInfo))
        Assert.True(CallMember("OpenStation", _Database.Stations(1), Nothing))
        Dim station As ActiveStationInfo = _App.ActiveStations(1)
        Try
            test(station)
        Finally
            Assert.True(CallMember("CloseStation", station, Application.CloseStationReasonEnum.Command, False))
        End Try
        Assert.Empty(_App.ActiveStations)
    End Sub

    ''' <summary>The player that plays (or pauses) the media item.</summary>
    Private Function Player(mediaId As Integer) As MediaPlayerBase
        Return CType(_App.MediaEngine, MediaEngine).MediaPlayers.GetPlayerByMediaId(mediaId, 0, MediaPlayerState.StatusEnum.Running)
    End Function

    <Fact>
    Public Sub QaeChangesModeAndGoes()
        WriteLogHour(_NextHour, 2002, 2002)
        OnStation(Sub(station)
                      Assert.Equal("Standby", Run("Qae.GetMode(1)").ReturnValue)
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.ChangeMode(1,Pause)").Result)
                      Assert.Equal("Pause", Run("Qae.GetMode(1)").ReturnValue)
                      Assert.Equal(PerformResult.ResultEnum.MandatoryParameterMissing, Run("Qae.ChangeMode(1,Sideways)").Result)
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.Go(1)").Result)
                      Assert.Equal("Go", Run("Qae.GetMode(1)").ReturnValue)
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
                      Dim status = Newtonsoft.Json.Linq.JArray.Parse(Run("Players.GetStatus(1)").ReturnValue).Single(Function(p) CInt(p("PlayerIndex")) = playing.Reference)
                      Assert.Equal("2002 Playing", $"{status("MediaId")} {status("Status")}")
                      Assert.Equal(PerformResult.ResultEnum.Failed, Run("Players.PlayItem(1,0,2999)").Result)
                  End Sub)
    End Sub

    <Fact>
    Public Sub OnAirControlIsTakenAndGivenBack()
        OnStation(Sub(station)
                      Assert.Equal("released", Run("OnAir.GetControlStatus(1)").ReturnValue)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                      Assert.Equal("controlled", Run("OnAir.GetControlStatus(1)").ReturnValue)
                      Assert.Equal(1, Count("SELECT COUNT(*) FROM [OnAirControl] WHERE [StationId] = 1 AND [ControllerLocationId] = @p0", _Database.LocationId))
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.ReleaseControl(1)").Result)
                      Assert.Equal("released", Run("OnAir.GetControlStatus(1)").ReturnValue)
                  End Sub)
    End Sub

    <Fact>
    Public Sub AFavouriteOfTheSharedSetPlays()
        Dim favourites As FavouritesModel = _App.Favourites
        Dim studio As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedType, _Database, 1) With {.Title = "Studio"}
        studio.FavouritesList.Add(New FavouriteItemViewModel With {.Index = 1, .MediaId = 2002, .Caption = "Song"})
        ' Written as the sets are kept in the shared "Favourites" folder.
        Directory.CreateDirectory(Path.Combine(_Folder, "Favourites"))
        Using stream = File.Create(Path.Combine(_Folder, "Favourites", "studio.xml"))
            Call New System.Runtime.Serialization.DataContractSerializer(GetType(FavouritesSet)).WriteObject(stream, studio)
        End Using
        favourites.LoadAllSets()
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("Favourite.PlayItem(-1,1)").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, Player(2002)?.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.specified_playerIndex_not_in_range, Run("Favourite.PlayItem(-1,2)").Result)
                  End Sub)
    End Sub

    <Fact>
    Public Sub LogHoursAreCopiedAndDeleted()
        Dim nine As New Date(2030, 1, 1, 9, 0, 0, DateTimeKind.Utc)
        WriteLogHour(nine, 2001, 2002)
        Dim itemsAtTen = Function() Count("SELECT COUNT(*) FROM [LogItems] WHERE [StationId] = 1 AND [ItemSequence] BETWEEN @p0 AND @p1",
                                          New LogItemSequence(nine.AddHours(1), 0).Value, New LogItemSequence(nine.AddHours(2), 0).Value - 1)
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.Ok, Run("Log.CopyHour(1,2030-01-01T09:00:00Z,1,2030-01-01T10:00:00Z)").Result)
                      Assert.Equal(2, itemsAtTen())
                      Assert.Contains("already exist", Run("Log.CopyHour(1,2030-01-01T09:00:00Z,1,2030-01-01T10:00:00Z)").Message)
                      Assert.Equal(PerformResult.ResultEnum.Ok, Run("Log.DeleteHour(1,2030-01-01T10:00:00Z)").Result)
                      Assert.Equal(0, itemsAtTen())
                      Assert.Equal(PerformResult.ResultEnum.InvalidParameters, Run("Log.DeleteHour(1,soon)").Result)
                  End Sub)
    End Sub

    <Fact>
    Public Sub AnAdvertBreakPlaysOnTheMyriadNetwork()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        For Each setting In {"IsEnabled=True", "ComputerAddress=127.0.0.1", $"ComputerPort={CType(server.LocalEndpoint, IPEndPoint).Port}"}.Select(Function(s) s.Split("="c))
            _Radio.Execute("INSERT INTO [StationSettings] ([StationId], [Name], [Value]) VALUES (1, @p0, @p1)", "Split." & setting(0), setting(1))
        Next
        Try
            OnStation(Sub(station)
                          Assert.Contains("does not have control", Run("Splits.PlaySplitGroup(1,3)").Message)
                          Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                          ' As the main window does for an opened station: the link connects while this location has control.
                          With station.Network
                              Assert.True(.Settings.EffectiveEnabled AndAlso .OnAirControl.IsController)
                              .ReleaseConnection()
                              .RequestConnection(False)
                          End With
                          Dim accept = server.AcceptTcpClientAsync()
                          Assert.True(accept.Wait(MixerTests.Wait), "no connection")
                          Using client = accept.Result, stream = client.GetStream()
                              stream.ReadTimeout = CInt(MixerTests.Wait.TotalMilliseconds)
                              Dim send = Sub(line As String) stream.Write(Text.Encoding.ASCII.GetBytes(line & vbNullChar), 0, line.Length + 1)
                              Dim receive = Function() As String
                                                Dim bytes As New Text.StringBuilder
                                                Dim b = stream.ReadByte()
                                                Do While b > 0
                                                    bytes.Append(ChrW(b))
                                                    b = stream.ReadByte()
                                                Loop
                                                Return bytes.ToString()
                                            End Function
                              send("+CONNECTED test server")
                              Assert.Equal("HELLO 1", receive())
                              send("+CONFIRMED")
                              Assert.True(Threading.SpinWait.SpinUntil(Function() station.Network.IsConnected, MixerTests.Wait))
                              Assert.Equal(PerformResult.ResultEnum.Success, Run("Splits.PlayAdvertBreak(1,2030-01-01T09:30:00Z)").Result)
                              Dim message As String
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

    <Fact>
    Public Sub LegacyOneLinersGoTheLogAndPauseAPlayer()
        WriteLogHour(_NextHour, 2002, 2002)
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.CommandCompleted, Run("Qae.ChangeMode(1,Pause)").Result)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("LOG GO").Result)
                      Dim playing = Player(2002)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, playing?.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run($"PLAYER PAUSE {playing.Reference}").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Paused, playing.State.Status)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run($"PLAYER PLAY {playing.Reference}").Result)
                      Assert.Equal(MediaPlayerState.StatusEnum.Playing, playing.State.Status)
                  End Sub)
    End Sub

    <Fact>
    Public Sub APlayedItemIsLoggedWithTheLocationUserAndOnAirControl()
        SetMember("CurrentUser", New MyriadUser With {.LoginName = "anna"})
        OnStation(Sub(station)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("OnAir.RequestControl(1)").Result)
                      Assert.Equal(PerformResult.ResultEnum.Success, Run("Players.PlayItem(1,0,2001)").Result)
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

End Class

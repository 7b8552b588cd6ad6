Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Hardware

''' <summary>
''' 006's Media, Recorders and Hardware command areas through its executioner, with its Application
''' prepared as StartApplicationAsync prepares it: shared and playout settings, the Myriad database
''' on the SQL Server stand-in, the media engine on the Windows-audio stand-in, the hardware manager.
''' </summary>
Public Class MediaCommandTests
    Implements IDisposable

    ''' <summary>
    ''' The Application is held as an Object, so its members are reached by late binding or by
    ''' reflection through SetMember.
    ''' </summary>
    Private ReadOnly _App As Object
    Private ReadOnly _Radio As New StationTestDatabase
    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "MediaCommandTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Database As MyriadDatabase

    ''' <summary>
    ''' The order matters. The registry and the Application come first. The settings are then given
    ''' to the Application before the database opens with them, and the location id is set before
    ''' the database is handed over.
    ''' </summary>
    Public Sub New()
        LicensingTestSetup.UseTestRegistry()
        Directory.CreateDirectory(_Folder)
        _App = New Application()
        Dim settings As New SharedSettings With {.ProfileName = "MediaCommandTests-" & Guid.NewGuid().ToString("N")}
        settings.FileLocations.Media = Path.Combine(_Folder, "Media")
        ' Enlist=false keeps the SQL connections out of any ambient transaction.
        settings.FileLocations.SqlConnectionSettings = New SqlConnectionSettings(_Radio.Server.ConnectionString() & ";Enlist=false")
        _App.SharedSettings = settings
        SetMember("PlayoutSettings", New PlayoutSettings)
        _Database = New MyriadDatabase(Nothing, settings.FileLocations)
        ' Suppress runs the open and the location lookup outside any ambient transaction.
        Using New Transactions.TransactionScope(Transactions.TransactionScopeOption.Suppress)
            Assert.True(_Database.OpenDatabase("Radio", settings.FileLocations.SqlConnectionSettings.ConnectionString, True, True))
            settings.LocationId = _Database.GetLocationId(Environment.MachineName, settings.ProfileName, True)
        End Using
        ' The database takes the location id that was just looked up for this machine and profile.
        _Database.LocationId = settings.LocationId
        SetMember("MyriadDatabase", _Database)
    End Sub

    Private Sub SetMember(name As String, value As Object)
        ' NonPublic is included so that properties with non-public setters can still be set. An
        ' unknown name leaves GetProperty with Nothing, and the call then throws.
        GetType(Application).GetProperty(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(_App, value)
    End Sub

    Private Shared Function Run(script As String) As PerformResult
        Return New Executioner(New Processor()).PerformCommandInternal(script, "", ProcessorBase.CommandSourceEnum.Inline, 0, True)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
        If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>A WAV file of 50 ms of silence (48 kHz mono 16-bit).</summary>
    Private Function NewWav(name As String) As String
        Dim fileName As String = Path.Combine(_Folder, name)
        Using w As New BinaryWriter(File.Create(fileName))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + 4800) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16) : w.Write(1S) : w.Write(1S)
            ' 4800 zero bytes are 2400 samples, which at 48000 Hz last 50 ms, as 404 expects.
            w.Write(48000) : w.Write(96000) : w.Write(2S) : w.Write(16S) : w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(4800) : w.Write(New Byte(4799) {})
        End Using
        Return fileName
    End Function

    Private Function MediaFile(mediaId As Integer) As String
        Return _Database.Media.GetItemFilename(mediaId)
    End Function

    <Fact>
    Public Sub MediaIsImportedCopiedMovedAndDeleted()
        Dim wav As String = NewWav("Jingle.wav")
        ' The -1 is the first parameter, as in the other areas, and 42 is the new item's id. The
        ' title is the file name without its extension.
        Assert.Equal(PerformResult.ResultEnum.Success, Run($"Media.ImportFile(-1,42,{wav})").Result)
        Assert.Equal("Jingle", _Database.Media.ReadItem(42).ItemTitle)
        Assert.Equal(TimeSpan.FromMilliseconds(50), _Database.Media.ReadItem(42).TotalLength)
        ' The imported media file is a byte-for-byte copy of the source WAV.
        Assert.Equal(File.ReadAllBytes(wav), File.ReadAllBytes(MediaFile(42)))
        ' A transport zip: the item's data and its audio.
        Dim zip As String = Path.Combine(_Folder, "Promo.zip")
        Using archive As ZipArchive = ZipFile.Open(zip, ZipArchiveMode.Create)
            archive.CreateEntryFromFile(wav, "Audio.wav")
            Using w As New StreamWriter(archive.CreateEntry("MediaItem.xml").Open())
                w.Write("<MediaItem><MediaId>7</MediaId><ItemTitle>Promo</ItemTitle></MediaItem>")
            End Using
        End Using
        ' The zip's MediaItem.xml says MediaId 7, but the item is stored under the id 43 given in
        ' the command.
        Assert.Equal(PerformResult.ResultEnum.Success, Run($"Media.ImportFile(-1,43,{zip})").Result)
        Assert.Equal("Promo", _Database.Media.ReadItem(43).ItemTitle)
        Assert.True(File.Exists(MediaFile(43)))
        ' An id in use is refused.
        Assert.Equal(PerformResult.ResultEnum.UnknownFailure, Run($"Media.ImportFile(-1,43,{wav})").Result)

        ' A copy keeps the source item, so items 42 and 44 both have files.
        Assert.Equal(PerformResult.ResultEnum.Success, Run("Media.CopyItem(-1,42,44)").Result)
        Assert.Equal("Jingle", _Database.Media.ReadItem(44).ItemTitle)
        Assert.True(File.Exists(MediaFile(42)) AndAlso File.Exists(MediaFile(44)))
        ' A move removes the old id's row and file, as 424 and 426 check.
        Assert.Equal(PerformResult.ResultEnum.Success, Run("Media.MoveItem(-1,44,45)").Result)
        Assert.Null(_Database.Media.ReadItem(44))
        Assert.Equal("Jingle", _Database.Media.ReadItem(45).ItemTitle)
        Assert.False(File.Exists(MediaFile(44)))
        Assert.True(File.Exists(MediaFile(45)))
        ' MediaFile(45) still gives the item's path after the delete. The file goes to a Recycle
        ' folder beside it.
        Assert.Equal(PerformResult.ResultEnum.Success, Run("Media.DeleteItem(-1,45)").Result)
        Assert.Null(_Database.Media.ReadItem(45))
        Assert.False(File.Exists(MediaFile(45)))
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(MediaFile(45)), "Recycle", Path.GetFileName(MediaFile(45)))))
        ' Id 0 is refused as an invalid parameter.
        Assert.Equal(PerformResult.ResultEnum.InvalidParameter, Run("Media.DeleteItem(-1,0)").Result)
    End Sub

    <Fact>
    Public Sub RecordersAreCountedPausedAndResumed()
        ' CreateSharedMediaEngine is not public, so it is called by reflection with the profile
        ' name, a local player type and an empty string.
        Dim create = GetType(Application).GetMethod("CreateSharedMediaEngine", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.True(CBool(create.Invoke(_App, {_App.SharedSettings.ProfileName, MediaEngine.PlayerTypeEnum.Local, ""})))
        Dim engine As MediaEngine = _App.MediaEngine
        Try
            Dim count As Integer = engine.MediaRecorders.NumberDevices
            Assert.True(count > 0)
            Assert.Equal(count, Run("Recorders.GetCount(-1)").ReturnValue)
            ' Recorder number 1 in the commands is Devices(1) here.
            Dim recorder = DirectCast(engine.MediaRecorders.Devices(1), MediaRecorderAudio)
            Assert.True(recorder.RecordItem(New MediaItem(50, "Recording", TimeSpan.Zero),
                                            New SmoothStream5.AudioRecorderBase.RecordFileParams With {.Filename = Path.Combine(_Folder, "00050.wav"), .StartMode = SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum.Immediately},
                                            MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto))
            ' Starting a recording on one recorder lowers the empty count by one.
            Assert.Equal(count - 1, Run("Recorders.GetEmptyCount(-1)").ReturnValue)
            Assert.Equal(PerformResult.ResultEnum.Success, Run("Recorders.Pause(-1,1)").Result)
            Assert.Equal(MediaDeviceBase.StatusBaseEnum.Paused, recorder.Status)
            ' The status is text that includes the recording item's MediaId.
            Assert.Contains("""MediaId"":50", CStr(Run("Recorders.GetStatus(-1)").ReturnValue))
            Assert.Equal(PerformResult.ResultEnum.Success, Run("Recorders.Resume(-1,1)").Result)
            Assert.Equal(MediaDeviceBase.StatusBaseEnum.Recording, recorder.Status)
            ' A recorder number one past the last device is refused.
            Assert.Equal(PerformResult.ResultEnum.InvalidParameters, Run($"Recorders.Pause(-1,{count + 1})").Result)
        Finally
            ' A recording's end goes to DesktopAppShared.MediaItemRecorded, which Mono can't run (Dispatcher.Invoke(Action)):
            ' the application lets go of the engine first.
            SetMember("MediaEngine", Nothing)
            ' The recording is abandoned before the engine is ended.
            DirectCast(engine.MediaRecorders.Devices(1), MediaRecorderAudio).AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Auto)
            _App.TerminateMediaEngine(engine)
            ' The engine made a local files folder for the profile, and this removes it.
            Directory.Delete(MediaEngCoreShared.GetMyriadLocalFilesDirectory(_App.SharedSettings.ProfileName), True)
        End Try
    End Sub

    <Fact>
    Public Sub HardwareLinesAreWrittenAndReadThroughTheManager()
        ' 002's Hardware Service on a free loopback port, with a Virtual Network Device (1) that a TCP peer talks to.
        Dim profile As String = "MediaCommandTests-" & Guid.NewGuid().ToString("N")
        ' One port is for the hardware service and one is for the virtual network device's own
        ' listener.
        Dim servicePort As Integer = LicensingTestSetup.FreePort(), vndPort As Integer = LicensingTestSetup.FreePort()
        ' The service reads its configuration from this file under the profile's local files
        ' folder.
        Dim config As String = ___BRGeneral.GetLocalFilesDirectory(profile) & "/Hardware Service v5/HardwareService5.xml"
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        ' The configuration holds one enabled VirtualNetwork device with handle 0 and reference 1,
        ' listening on vndPort, and an empty patch bay.
        Call New XElement("galdeLio.HardwareService5", New XElement("tcpPort", servicePort), New XElement("devices",
            New XElement("device", New XElement("deviceType", CInt(HardwareDeviceTypeEnum.VirtualNetwork)), New XElement("deviceHandle", 0), New XElement("deviceReference", 1), New XElement("availability", CInt(AvailabilityEnum.Enabled)),
                         New XElement("additionalParameters", New XElement("tcpListenEnabled", True), New XElement("tcpListenPort", vndPort)))), New XElement("patchBay")).Save(config)
        Using service As New HardwareServer
            Assert.True(service.StartServer(profile, New GaldeLio.HardwareService5.RemoteEndpointBehavior))
            Try
                Dim settings As PlayoutSettings = _App.PlayoutSettings
                ' Connection 0 points to device reference 1 on the service, so
                ' "Hardware.WriteLine(0,...)" reaches that device.
                settings.HardwareDeviceConnections.Add(0, New HardwareManagerBase.DeviceConnection With {.ServerAddress = "127.0.0.1", .ServerPort = servicePort, .DeviceReference = 1})
                _App.LoadHardwareManager()
                Using peer As New TcpClient
                    ' Connect is retried until the device's listener accepts, within
                    ' MixerTests.Wait.
                    Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                                 Try
                                                                     peer.Connect(IPAddress.Loopback, vndPort)
                                                                     Return True
                                                                 Catch ex As SocketException
                                                                     Return False
                                                                 End Try
                                                             End Function, MixerTests.Wait))
                    ' A read timeout stops ReadLine from blocking forever if the expected line
                    ' never comes.
                    peer.ReceiveTimeout = CInt(MixerTests.Wait.TotalMilliseconds)
                    Dim reader As New StreamReader(peer.GetStream())
                    ' The manager connects to the service in the background.
                    Assert.True(Threading.SpinWait.SpinUntil(Function() Run("Hardware.WriteLine(0,7,Set)").Result = PerformResult.ResultEnum.OK, MixerTests.Wait))
                    Do Until reader.ReadLine().Trim() = "HWLINE {7} ON"
                    Loop
                    Dim send As Byte() = Text.Encoding.ASCII.GetBytes("HWLINE {3} ON" & vbCr)
                    peer.GetStream().Write(send, 0, send.Length)
                    ' Reading is retried until the manager has taken in the peer's report, which
                    ' reads back as "Set".
                    Assert.True(Threading.SpinWait.SpinUntil(Function() CStr(Run("Hardware.ReadLine(0,3)").ReturnValue) = "Set", MixerTests.Wait))
                    ' Connection 5 is not configured, so the write fails.
                    Assert.Equal(PerformResult.ResultEnum.Failed, Run("Hardware.WriteLine(5,7,Set)").Result)
                End Using
            Finally
                ' HardwareManager is not public, so it is read by reflection. It can be Nothing if
                ' loading never made one, hence the ?. call.
                Dim manager As Object = GetType(Application).GetProperty("HardwareManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_App)
                manager?.StopHardwareManager()
                service.StopServer()
                ' This removes the profile's local files, including the service's configuration.
                Directory.Delete(___BRGeneral.GetLocalFilesDirectory(profile), True)
            End Try
        End Using
    End Sub

End Class

' Starts and stops the TCP and UDP inputs that carry commands to the processor, and dispatches
' recorder commands to a station's media engine. Each Start method first tears down any existing
' input, and a port of 0 leaves that input stopped. HandleRecorderCommand resolves a media engine
' from the station id parameter and answers query verbs before any recorder index is checked. It
' then validates or picks a recorder and forwards the action to it. GetAllRecordersCommands builds
' the help entries that describe each recorder verb and its parameters.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.SmoothStream5
Imports Newtonsoft

Namespace Commands
 ' primary interface for commands from tcp sockets or UDP packets

 Partial Public Class Processor ' implementation of all the command handlers
  Inherits ProcessorBase

#Region "TCP Listener"


  ''' <summary>
  ''' Returns True whether or not a listener was started, so the result cannot show that a zero port
  ''' left TCP input off.
  ''' </summary>
  Public Function StartTcpListener(listenTCPPort As Integer, connectionTimeout As TimeSpan) As Boolean
   MetricsWatcher.TrackEvent("StartTcpListener", Metrics.GetPropertiesFromPairsArray(New String() {"listenTcpPort", listenTCPPort.ToString}), Nothing)

   ' Stopping first drops the previous host before a new one is built, so two hosts are never held
   ' at once.
   If _TcpListenerHost IsNot Nothing Then StopTcpListener()

   ' A port of 0 means no TCP input: the old listener has been stopped above and nothing replaces
   ' it.
   If listenTCPPort <> 0 Then
    _TcpListenerHost = New TCPListenerHost(listenTCPPort) With {
     .ConnectionTimeout = connectionTimeout,
     .WelcomeMessage = "+Connected to " & My.Application.Info.ProductName & " v" & My.Application.Info.Version.ToString
    }
    _TcpListenerHost.Startup()
   End If
   Return True
  End Function

  ''' <summary>
  ''' Can be called when nothing is running. Shutdown is called only on a host that has left
  ''' NotStarted, and the field is cleared either way, so the next start builds a fresh host.
  ''' </summary>
  Public Function StopTcpListener() As Boolean
   If _TcpListenerHost IsNot Nothing Then

    If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.NotStarted Then
     _TcpListenerHost.Shutdown()
    End If
    _TcpListenerHost = Nothing
   End If
   Return True
  End Function

#End Region

#Region "UDP Client"

  ''' <summary>
  ''' Setup errors are reported rather than thrown, and the function still returns True. Because the
  ''' current client is always stopped first, calling with port 0 simply turns UDP input off.
  ''' </summary>
  Public Function StartUdpClient(udpPort As Integer) As Boolean
   MetricsWatcher.TrackEvent("StartUdpClient", Metrics.GetPropertiesFromPairsArray(New String() {"listenUdpPort", udpPort.ToString}), Nothing)

   StopUdpClient()

   If udpPort <> 0 Then
    ' Each start gets its own token source, so cancelling it in StopUdpClient ends only the
    ' receive loop that belongs to this client.
    _UDPCancellationTokenSource = New Threading.CancellationTokenSource
    Try
     ' The InterNetwork family makes this an IPv4-only socket.
     _UDPClient = New Net.Sockets.UdpClient(Net.Sockets.AddressFamily.InterNetwork) With {
      .ExclusiveAddressUse = False}

     ' Turning off exclusive use and turning on ReuseAddress allow this socket to bind a port that
     ' another socket already holds.
     _UDPClient.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)

     ' IPAddress.Any accepts datagrams arriving on every local IPv4 interface for the given port.
     Dim endPoint As Net.IPEndPoint = New Net.IPEndPoint(Net.IPAddress.Any, udpPort)
     _UDPClient.Client.Bind(endPoint)
     ' The call is not awaited, so the receive loop runs in the background until the token is
     ' cancelled or the socket is closed.
     AcceptUdpConnectionsAsync(_UDPClient, _UDPCancellationTokenSource.Token)
    Catch ex As Exception
     ' If binding fails, the token source and any created client stay in their fields until the
     ' next StopUdpClient clears them.
     ___BRDebug.ReportError(String.Format("setting up the Command Processor to listen for UDP messages on Port {0}", udpPort.ToString), ex, False)
    End Try
   End If
   Return True
  End Function

  ''' <summary>
  ''' The token is cancelled before the socket is closed so the background loop can see
  ''' cancellation. Errors from Close and Dispose are swallowed so the field is always cleared.
  ''' </summary>
  Public Function StopUdpClient() As Boolean
   If _UDPCancellationTokenSource IsNot Nothing Then
    _UDPCancellationTokenSource.Cancel()
    _UDPCancellationTokenSource = Nothing
   End If
   If _UDPClient IsNot Nothing Then
    Try
     _UDPClient.Close()
     _UDPClient.Dispose()
    Catch ex As Exception
    End Try
    _UDPClient = Nothing
   End If
   Return True
  End Function

#End Region

  ' recorder commands
  ' Sample Commands
  ' MyriadRecorder.GetCount()
  ' MyriadRecorder.RecordItem(stationId,recorderIndex,mediaId)

  Friend Function HandleRecorderCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As GaldeLio.MyriadPlayoutCore5.Commands.PerformResult

   If String.IsNullOrWhiteSpace(objectVerb) Then
    Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
   End If

   Dim recorderCommand = RecorderCommandTypeEnum.Unknown
   ' Matching is case-insensitive, so "getstatus" and "GetStatus" both parse.
   [Enum].TryParse(Of RecorderCommandTypeEnum)(objectVerb, True, recorderCommand)

   If parametersArray Is Nothing Then
    ' ReDim to -1 gives an empty array, so the Count checks below work without a separate null
    ' test.
    ReDim parametersArray(-1)
   End If

   ' With no parameters an empty string is passed. A negative result selects the application's own
   ' media engine instead of a station's engine.
   Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)))

   Dim stationMediaEngine As MediaEngine
   If stationId < 0 Then
    stationMediaEngine = My.Application.MediaEngine
   Else
    Dim stationInfo As ActiveStationInfo = Nothing
    ' The station must already be in ActiveStations and must own a media engine; otherwise an
    ' InvalidParameters result names which check failed.
    If Not My.Application.ActiveStations.TryGetValue(stationId, stationInfo) Then
     Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "station Not Open")
    End If
    If stationInfo?.MediaEngine Is Nothing Then
     Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "station does not have a Media Engine")
    End If
    stationMediaEngine = stationInfo.MediaEngine
   End If

   With stationMediaEngine
    ' The query verbs need only the station id, so they return here before any recorder-index
    ' checks.
    Select Case recorderCommand
     Case RecorderCommandTypeEnum.GetCount
      Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaRecorders.NumberDevices)
     Case RecorderCommandTypeEnum.GetEmptyCount
      Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaRecorders.GetAvailableDeviceCount(MediaDeviceBase.StatusBaseEnum.NotEnabled))
     Case RecorderCommandTypeEnum.GetStatus
      ' Each recorder is turned into a RecorderStatusResult and the list is returned as a JSON
      ' array. ItemTitle is empty when the recorder has no media item.
      Dim statusQuery = From r As MediaRecorderAudio In .MediaRecorders.Devices.Values Select
                      New RecorderStatusResult() With {.RecorderIndex = r.Reference, .StationId = stationId, .Status = r.Status, .MediaId = r.MediaId, .ItemTitle = If(r.MediaItem Is Nothing, "", r.MediaItem.ItemTitle)}

      Return New PerformResult(PerformResult.ResultEnum.Success, "", Newtonsoft.Json.JsonConvert.SerializeObject(statusQuery))
    End Select

    Dim recorderIndex As Integer
    Dim recorder As MediaRecorderAudio

    ' Every verb that reaches this point needs at least the station id parameter. An unrecognised
    ' verb with no parameters therefore gets MissingParameters, not UnknownVerb.
    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
     Return New PerformResult(PerformResult.ResultEnum.MissingParameters, "No parameters")
    End If


    Select Case recorderCommand
     Case RecorderCommandTypeEnum.Pause, RecorderCommandTypeEnum.Resume, RecorderCommandTypeEnum.WaitForLevel, RecorderCommandTypeEnum.CloseAndSave, RecorderCommandTypeEnum.Abandon

      recorderIndex = 0
      If parametersArray.Count <= 1 Then
       Return New PerformResult(PerformResult.ResultEnum.MissingParameters, "parameters required: (stationId,RecorderIndex)")
      Else
       ' Val reads the leading numeric text, so "2abc" gives 2 and "x" gives 0. The zero then
       ' fails the range check below.
       recorderIndex = Val(parametersArray(1))
      End If
      ' Recorder indexes run from 1 to NumberDevices, as the help notes state. With 4 recorders, 0
      ' and 5 are both rejected.
      If Not IsInRange(recorderIndex, 1, .MediaRecorders.NumberDevices) Then
       Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "invalid RecorderIndex:" & recorderIndex.ToString)
      End If

      recorder = DirectCast(.MediaRecorders.Devices(recorderIndex), MediaRecorderAudio)


      Dim commandResult As Boolean = False
      Select Case recorderCommand
       Case RecorderCommandTypeEnum.CloseAndSave
        ' Each action is tagged with Script as its source. A False return from the recorder
        ' becomes a Failed result that names the verb.
        commandResult = recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script)
       Case RecorderCommandTypeEnum.Abandon
        commandResult = recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script)
       Case RecorderCommandTypeEnum.Pause
        commandResult = recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script)
       Case RecorderCommandTypeEnum.Resume
        commandResult = recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script)
       Case RecorderCommandTypeEnum.WaitForLevel
        commandResult = recorder.WaitForLevel(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script)
      End Select

      If commandResult Then
       Return New PerformResult(PerformResult.ResultEnum.Success)
      Else
       Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to " & recorderCommand.ToString)
      End If

     ' RecordItem needs four parameters. RequestRecord needs two, but an index of 0 lets the code
     ' choose a recorder.
     Case RecorderCommandTypeEnum.RecordItem, RecorderCommandTypeEnum.RequestRecord
      Dim recorderId As Integer = 0
      Dim mediaId As Integer = 0

      If recorderCommand = RecorderCommandTypeEnum.RecordItem Then
       ' A Count of 3 or less means at least one of stationId, recorderIndex, mediaId or startMode
       ' is missing.
       If parametersArray.Count <= 3 Then
        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, "parameters required: (stationId,recorderIndex,mediaId,startMode)")
       Else
        recorderId = Val(parametersArray(1))
        mediaId = Val(parametersArray(2))
        ' A non-numeric mediaId also arrives here as 0 through Val.
        If mediaId = 0 Then
         Return New PerformResult(PerformResult.ResultEnum.Failed, "no mediaId specified")
        End If
       End If
       ' get recorderId if supplied
      ElseIf parametersArray.Count <= 1 Then
       Return New PerformResult(PerformResult.ResultEnum.MissingParameters, "parameters required: (stationId,recorderIndex)")
      Else
       recorderId = Val(parametersArray(1))
      End If


      ' find a recorderIndex if recorderId is not set
      If recorderId = 0 Then recorderId = .MediaRecorders.GetDeviceIndexByMediaId(mediaId, Nothing, MediaDeviceBase.StatusBaseEnum.Paused) 'see if there is a Recorder Paused on this media item
      If recorderId = 0 Then
       ' If no paused recorder is found, any recorder available for voicetrack content is taken. A
       ' result of 0 means none is free.
       recorderId = .MediaRecorders.GetAvailableDeviceIndex(MediaItem.ContentTypesEnum.Voicetrack)
       If recorderId = 0 Then
        Return New PerformResult(PerformResult.ResultEnum.Failed, "no available Recorders")
       End If
      Else
       ' Only a caller-supplied id or a paused-recorder id is range-checked. An index from
       ' GetAvailableDeviceIndex is used as returned.
       If Not IsInRange(recorderId, 1, .MediaRecorders.NumberDevices) Then
        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, "invalid RecorderIndex:" & recorderId.ToString)
       End If
      End If


      recorder = DirectCast(.MediaRecorders.Devices(recorderId), MediaRecorderAudio)

      If recorderCommand = RecorderCommandTypeEnum.RecordItem Then
       Dim recorderStartMode As SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum = SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum.WhenLevelTriggered
       ' The start mode is matched case-insensitively. If it does not parse, the error lists every
       ' valid name, joined by slashes.
       If Not [Enum].TryParse(Of SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum)(parametersArray(3), True, recorderStartMode) Then
        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, "Invalid startMode,valid values are : " & GetValidRecorderStartModeString())
       End If

       ' valid startMode, force it!
       Dim params As New DesktopAppShared.RecordMediaItemParams()
       ' The parsed start mode overrides whatever mode RecordMediaItem would otherwise use, and
       ' the chosen recorder is passed in with it.
       params.ForceStartMode = recorderStartMode
       params.RecorderDevice = recorder

       If DesktopAppShared.RecordMediaItem(mediaId, params) Then
        Return New PerformResult(PerformResult.ResultEnum.Success)
       Else
        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
       End If

      Else ' have requestrecord which uses level triggering
       ' Default RequestRecordItemParams are passed, so the media item and trigger settings are
       ' left to the recorder.
       If DirectCast(recorder, MediaRecorderAudio).RequestRecordItem(New MediaRecorderAudio.RequestRecordItemParams(), MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Script) Then
        Return New PerformResult(PerformResult.ResultEnum.Success)
       Else
        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
       End If
      End If

     Case Else
      Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, "unknown Command verb:" & objectVerb)
    End Select

   End With
  End Function

  ''' <summary>
  ''' Builds the list of start-mode names from Enum.GetValues, so entries follow the enum's value
  ''' order. For example, three members give "First/Second/Third".
  ''' </summary>
  Private Shared Function GetValidRecorderStartModeString() As String
   Dim l = (From a In [Enum].GetValues(GetType(SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum)).Cast(Of Object) Select startMode = DirectCast(a, SmoothStream5.AudioRecorderBase.RecordFileParams.StartModeEnum) Select s = startMode.ToString).ToList
   Return String.Join("/", l)
  End Function


  ''' <summary>
  ''' Builds the help list: the seven action verbs first, then the three query verbs. The query verb
  ''' names come from RecorderCommandTypeEnum.ToString, so they match what TryParse accepts.
  ''' </summary>
  Private Shared Function GetAllRecordersCommands() As List(Of CommandDetailsStructure)
   Dim commands As New List(Of CommandDetailsStructure) From
     {
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "RecordItem", .Description = "Starts Recording into a specific Media Item",
                .Parameters = "stationId,RecorderIndex,mediaId," & GetValidRecorderStartModeString,
                .Notes = "startMode must be one of: " & GetValidRecorderStartModeString
      }},
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "RequestRecord", .Description = "Starts Recording into the first available Personal Media Id using the logged in user's Level Trigger preferences",
                .Parameters = "stationId,recorderIndex",
                .Notes = ""
      }},
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "WaitForLevel", .Description = "Changes a recorder that was started with a startMode of WaitForResume to LevelTrigger instead",
                .Parameters = "stationId,recorderIndex",
                .Notes = "recorderIndex is required (1 to number of Recorders)"}
      },
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "Resume", .Description = "Resumes a recorder that was paused or was started with a startMode of WaitForResume",
                .Parameters = "stationId,recorderIndex",
                .Notes = "recorderIndex is required (1 to number of Recorders)"}
      },
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "Pause", .Description = "Pauses a recorder that actively recording",
                .Parameters = "stationId,recorderIndex",
                .Notes = "recorderIndex is required (1 to number of Recorders)"}
      },
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "Abandon", .Description = "Abandons the recording",
                .Parameters = "stationId,recorderIndex",
                .Notes = "recorderIndex is required (1 to number of Recorders)"}
      },
      {New CommandDetailsStructure With {.Area = AreaEnum.Recorder, .Verb = "CloseAndSave", .Description = "Closes and saves the current recording",
                .Parameters = "stationId,recorderIndex",
                .Notes = "recorderIndex is required (1 to number of Recorders)"}
     }
    } ' List

   Dim details As CommandDetailsStructure
   ' A new instance is created before each entry, so every entry added to the list is distinct.
   details = New CommandDetailsStructure()
   With details
    .Area = AreaEnum.Recorder
    .Verb = RecorderCommandTypeEnum.GetCount.ToString
    .Description = "Returns the total number of Media Recorders"
    .Parameters = "stationId"
    .Notes = ""
   End With
   commands.Add(details)
   details = New CommandDetailsStructure()
   With details
    .Area = AreaEnum.Recorder
    .Verb = RecorderCommandTypeEnum.GetEmptyCount.ToString
    .Description = "Returns the total number of empty Media Recorders"
    .Parameters = "stationId"
    .Notes = ""
   End With
   commands.Add(details)
   details = New CommandDetailsStructure()
   With details
    .Area = AreaEnum.Recorder
    .Verb = RecorderCommandTypeEnum.GetStatus.ToString
    .Description = "Returns the current status of all Media Recorders"
    .Parameters = "stationId"
    .Notes = ""
   End With
   commands.Add(details)

   Return commands
  End Function

 End Class
End Namespace ' Commands

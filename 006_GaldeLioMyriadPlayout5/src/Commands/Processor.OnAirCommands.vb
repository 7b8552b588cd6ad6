' Carries out on-air command verbs for one open station and describes those verbs for help output.
' HandleOnAirCommand parses the verb without regard to case and takes the station id from the
' first parameter. It checks that the station is in My.Application.ActiveStations and has an
' OnAirControl, then branches on the verb. Control verbs go to that OnAirControl. The now-playing
' and show verbs read or replace the StationCurrentInformation returned by
' MyriadNetConnectionBase.GetStationCurrentInfo, and the setters then push the change to Ocp and
' Network. Reads and replacements of CurrentOcpLogItems lock that collection, so the readers and
' the setter are kept apart. GetAllOnAirCommands lists the same verbs with their parameter layout.
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports Newtonsoft.Json

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Returns a PerformResult for each outcome handled here, and getters pass their data as
        ''' its third argument. parametersArray holds the station id at index 0 and, for setter
        ''' verbs, a JSON string at index 1.
        ''' </summary>
        Friend Function HandleOnAirCommand(ByVal objectVerb As String, ByVal parametersArray() As String, ByVal commandCaption As String, ByVal reason As String) As PerformResult
            Const THIS_METHOD As String = "HandleOnAirCommand" : Debug.WriteLine("IN: " & THIS_METHOD)

            ' An empty or blank verb is rejected before any station lookup, so it reports NoVerb
            ' and never NotOpen.
            If String.IsNullOrWhiteSpace(objectVerb) = True Then
                Debug.WriteLine($"OUT: {THIS_METHOD} failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
            End If

            Dim onAirCmdType As OnAirCommandTypeEnum = OnAirCommandTypeEnum.Unknown
            Dim successFlag As Boolean

            ' ignoreCase is True, so "getcontrolstatus" selects GetControlStatus. The Boolean
            ' result is discarded, so the Select Case below works only from the value left in
            ' onAirCmdType.
            Call [Enum].TryParse(objectVerb, True, onAirCmdType)

            ' parametersArray must not be Nothing here, because Length is read directly. An empty
            ' array passes an empty string to GetStationId, and any negative return is treated as
            ' missing, invalid or not open.
            Dim activeStationId As Integer = GetStationId(If(parametersArray.Length = 0, "", parametersArray(0)))
            If activeStationId < 0 Then
                Debug.WriteLine($"OUT: {THIS_METHOD} failed, no station ID or station not open")
                Return New PerformResult(PerformResult.ResultEnum.NotOpen, "Invalid or missing stationId parameter")
            End If

            Dim currStationInfo As ActiveStationInfo = Nothing
            ' A valid id is not enough: the station must also be in the ActiveStations dictionary,
            ' or the verb reports NotOpen.
            If My.Application.ActiveStations.TryGetValue(activeStationId, currStationInfo) = False Then
                Debug.WriteLine($"OUT: {THIS_METHOD} failed, station not open")
                Return New PerformResult(PerformResult.ResultEnum.NotOpen, "station Not Open")
            End If

            ' The ?. also covers a Nothing value stored in the dictionary under this id.
            Dim stationOnAirControl As OnAirControl = currStationInfo?.OnAir
            If stationOnAirControl Is Nothing Then
                Debug.WriteLine($"OUT: {THIS_METHOD} failed, station does not have OnAir Controller")
                Return New PerformResult(PerformResult.ResultEnum.NotOpen, "station does not have OnAir Controller")
            End If

            Select Case onAirCmdType

                Case OnAirCommandTypeEnum.RequestControl
                    ' The Boolean from RequestOnAirControl maps directly to Success or Failed.
                    successFlag = stationOnAirControl.RequestOnAirControl(OnAirControl.RequestReasonEnum.RequestedViaCommand, True)
                    Debug.WriteLine($"OUT: {THIS_METHOD} result: {successFlag.ToString}")
                    Return New PerformResult(If(successFlag, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                Case OnAirCommandTypeEnum.ReleaseControl
                    ' ReleaseOnAirControl gives back no result that is checked here, so a release
                    ' request always reports Success once it gets this far.
                    stationOnAirControl.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.RequestedViaCommand, True)
                    successFlag = True
                    Debug.WriteLine($"OUT: {THIS_METHOD} result: {successFlag.ToString}")
                    Return New PerformResult(If(successFlag, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                Case OnAirCommandTypeEnum.GetControlStatus
                    ' The status is returned as the enum member's name in the data slot, with an
                    ' empty message.
                    Dim statusText As String = stationOnAirControl.Status.ToString
                    Debug.WriteLine($"OUT: {THIS_METHOD} result: {statusText.ToString}")
                    Return New PerformResult(PerformResult.ResultEnum.Success, "", statusText)

                Case OnAirCommandTypeEnum.GetNowPlayingSimple
                    'get the now playing information
                    Dim stationCurrentInfo As MyriadNetConnectionBase.StationCurrentInformation = MyriadNetConnectionBase.GetStationCurrentInfo(activeStationId)
                    ' The ?. folds a missing StationCurrentInformation and a missing item
                    ' collection into one case. Both return Success with empty data, not a
                    ' failure.
                    If stationCurrentInfo?.CurrentOcpLogItems Is Nothing = False Then
                        Try
                            Dim nowPlayingItems As New List(Of SimpleNowPlayingItem)
                            ' The lock is taken on the collection itself, the same object the
                            ' setter locks while clearing and refilling it. The ToList snapshot
                            ' therefore never shows a half-replaced list.
                            SyncLock stationCurrentInfo.CurrentOcpLogItems
                                For Each item In stationCurrentInfo.CurrentOcpLogItems.ToList
                                    nowPlayingItems.Add(New SimpleNowPlayingItem(item))
                                Next
                            End SyncLock
                            ' Serialization runs on the private copy, outside the lock, so the
                            ' lock is held only while the items are copied.
                            Dim resultJsonString = JsonConvert.SerializeObject(nowPlayingItems)
                            Debug.WriteLine($"OUT: {THIS_METHOD} result: {resultJsonString}")
                            Return New PerformResult(PerformResult.ResultEnum.Success, "", resultJsonString)
                        Catch ex As Exception
                            Debug.WriteLine($"OUT: {THIS_METHOD} Failed to serialize")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, $"Failed to serialize results: {ex.Message}")
                        End Try
                    Else
                        Debug.WriteLine($"OUT: {THIS_METHOD} result: (No current items)")
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", "")
                    End If

                Case OnAirCommandTypeEnum.SetNowPlayingSimple
                    ' Setting needs two parameters: the station id and a JSON array of simple
                    ' items. With only the id, it reports MissingParameter.
                    If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                        Debug.WriteLine($"OUT: {THIS_METHOD} failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameter, "No parameters, require (stationid,jsonString)")
                    End If
                    'get the now playing information
                    Dim stationCurrentInfo As MyriadNetConnectionBase.StationCurrentInformation = MyriadNetConnectionBase.GetStationCurrentInfo(activeStationId)
                    ' Both StationCurrentInformation and the Qae state must exist. Otherwise
                    ' control drops past these blocks to the NotOpen result after them.
                    If stationCurrentInfo Is Nothing = False Then
                        If currStationInfo?.Qae?.QaeState Is Nothing = False Then
                            Try
                                ' A JSON literal null deserializes to Nothing and reports Failed
                                ' below. Malformed JSON, or a single object where an array is
                                ' needed, throws and is reported by the Catch.
                                Dim simpleNowPlayingItems As List(Of SimpleNowPlayingItem) = JsonConvert.DeserializeObject(Of List(Of SimpleNowPlayingItem))(parametersArray(1))
                                If simpleNowPlayingItems Is Nothing = False Then

                                    'create a complete list of LogItems from the SimpleNowPlaying List
                                    With currStationInfo
                                        ' The replacement list is built in full, including any
                                        ' database reads, before the shared collection is locked.
                                        Dim newListOCPLogItems As New LogItems
                                        For Each simpleItem In simpleNowPlayingItems
                                            'create log item from mediaitem, then update the provided tags
                                            Dim logItem As LogItem = Nothing
                                            ' Example: for
                                            ' [{"MediaId":1234,...},{"MediaId":0,...}], the first
                                            ' entry starts from the media item read from the
                                            ' station database. The second starts as a blank
                                            ' LogItem built only from its JSON fields.
                                            If simpleItem.MediaId > 0 Then  'try read mediaitem and create logitem
                                                logItem = .MyriadLog.GetNewLogItemFromMediaItem(.MyriadDatabase.MediaBasic.ReadItem(simpleItem.MediaId, MediaItem.AdditionalInfoEnum.None, False, True))
                                            End If
                                            ' When no log item comes back from the media-item
                                            ' path, or MediaId is zero or negative, a blank
                                            ' LogItem is used so the entry is still added.
                                            If logItem Is Nothing Then
                                                logItem = New LogItem
                                            End If

                                            ' FillLogItem runs after any database read, so the
                                            ' values supplied in the JSON are written over the
                                            ' fields taken from the database.
                                            simpleItem.FillLogItem(logItem)
                                            newListOCPLogItems.Add(logItem)
                                        Next
                                        'copy the new list to the Current list
                                        SyncLock stationCurrentInfo.CurrentOcpLogItems
                                            ' Clear and AddItems run inside one lock, so the Get
                                            ' verbs see either the whole old list or the whole new
                                            ' list.
                                            stationCurrentInfo.CurrentOcpLogItems.Clear()
                                            stationCurrentInfo.CurrentOcpLogItems.AddItems(newListOCPLogItems)
                                        End SyncLock
                                        'update the billboard file
                                        .MyriadLog.WriteBillboardFileAsync(newListOCPLogItems)
                                        'send to ocp and myriadnetwork
                                        .Ocp?.SendCurrentAndNextLogItems()
                                        ' Ocp and Network are both optional through ?.. They are
                                        ' notified only after the swap and the billboard call, so
                                        ' they send the new current and next items.
                                        .Network?.SendCurrentAndNextLogItems()
                                        ' The count logged is the number of entries built from the
                                        ' JSON. An empty array gives zero and still clears the
                                        ' current list.
                                        Debug.WriteLine($"OUT: {THIS_METHOD} result: {newListOCPLogItems.Count} items")
                                        Return New PerformResult(PerformResult.ResultEnum.Success)
                                    End With

                                Else  'failed
                                    Debug.WriteLine($"OUT: {THIS_METHOD} Failed, json deserialized to empty object")
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, "Failed, json deserialized to empty object")
                                End If
                            Catch ex As Exception
                                Debug.WriteLine($"OUT: {THIS_METHOD} Failed to deserialize json")
                                Return New PerformResult(PerformResult.ResultEnum.Failed, $"Failed to deserialize json: {ex.Message}")
                            End Try
                        End If
                    End If
                    ' This is reached only when StationCurrentInformation or the Qae state is
                    ' missing. Successful paths and JSON failures return earlier.
                    Debug.WriteLine($"OUT: {THIS_METHOD} result: (station not found)")
                    Return New PerformResult(PerformResult.ResultEnum.NotOpen, "station cannot be found")

                Case OnAirCommandTypeEnum.GetNowPlayingFull
                    'get the now playing information
                    Dim stationCurrentInfo As MyriadNetConnectionBase.StationCurrentInformation = MyriadNetConnectionBase.GetStationCurrentInfo(activeStationId)
                    ' Missing station information or a missing item collection again gives Success
                    ' with empty data.
                    If stationCurrentInfo?.CurrentOcpLogItems Is Nothing = False Then
                        Try
                            Dim resultJsonString As String
                            SyncLock stationCurrentInfo.CurrentOcpLogItems
                                ' Unlike the simple verb, the full LogItems are serialized while
                                ' the lock is held, so the setter waits until serialization
                                ' finishes.
                                resultJsonString = JsonConvert.SerializeObject(stationCurrentInfo.CurrentOcpLogItems.ToList)
                            End SyncLock
                            Debug.WriteLine($"OUT: {THIS_METHOD} result: {resultJsonString}")
                            Return New PerformResult(PerformResult.ResultEnum.Success, "", resultJsonString)
                        Catch ex As Exception
                            Debug.WriteLine($"OUT: {THIS_METHOD} Failed to serialize")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, $"Failed to serialize results: {ex.Message}")
                        End Try
                    Else
                        Debug.WriteLine($"OUT: {THIS_METHOD} result: (No current items)")
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", "")
                    End If

                Case OnAirCommandTypeEnum.GetShowInformation
                    'get the now playing information
                    Dim stationCurrentInfo As MyriadNetConnectionBase.StationCurrentInformation = MyriadNetConnectionBase.GetStationCurrentInfo(activeStationId)
                    If stationCurrentInfo Is Nothing = False Then
                        Try
                            ' ShowInformation is serialized as it stands. A Nothing value comes
                            ' out from Json.NET as the text null, not as an empty string.
                            Dim resultJsonString As String = JsonConvert.SerializeObject(stationCurrentInfo.ShowInformation)
                            Debug.WriteLine($"OUT: {THIS_METHOD} result: {resultJsonString}")
                            Return New PerformResult(PerformResult.ResultEnum.Success, "", resultJsonString)
                        Catch ex As Exception
                            Debug.WriteLine($"OUT: {THIS_METHOD} Failed to serialize")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, $"Failed to serialize results: {ex.Message}")
                        End Try
                    Else
                        Debug.WriteLine($"OUT: {THIS_METHOD} result: (No current items)")
                        ' Only missing station information leads here. It reports Success with
                        ' empty data, matching the other getters.
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", "")
                    End If


                Case OnAirCommandTypeEnum.SetShowInformation
                    ' Two parameters are needed: the station id and a single JSON object holding
                    ' Reference and Title.
                    If parametersArray Is Nothing OrElse parametersArray.Length < 2 Then
                        Debug.WriteLine($"OUT: {THIS_METHOD} failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.MissingParameter, "No parameters, require (stationid,jsonString)")
                    End If
                    'get the now playing information
                    Dim stationCurrentInfo As MyriadNetConnectionBase.StationCurrentInformation = MyriadNetConnectionBase.GetStationCurrentInfo(activeStationId)
                    If stationCurrentInfo Is Nothing = False Then
                        ' As with SetNowPlayingSimple, the Qae state must exist, because the show
                        ' details are written into it below.
                        If currStationInfo?.Qae?.QaeState Is Nothing = False Then
                            Try
                                ' A JSON literal null gives Nothing and reports Failed. Invalid
                                ' JSON throws and is caught below with the deserialize message.
                                Dim showInfo As MyriadNetConnectionBase.StationCurrentInformation.ShowInformationClass = JsonConvert.DeserializeObject(Of MyriadNetConnectionBase.StationCurrentInformation.ShowInformationClass)(parametersArray(1))
                                If showInfo Is Nothing = False Then
                                    'update the QaeState
                                    With currStationInfo
                                        ' Only Reference and Title are copied, into both the Qae
                                        ' state and StationCurrentInformation.ShowInformation, so
                                        ' the two hold the same show details. Any other fields in
                                        ' the incoming object are ignored.
                                        With .Qae.QaeState
                                            .CurrentHourShowReference = showInfo.Reference
                                            .CurrentHourShowTitle = showInfo.Title
                                        End With
                                        'update the current show information
                                        stationCurrentInfo.ShowInformation.Reference = showInfo.Reference
                                        stationCurrentInfo.ShowInformation.Title = showInfo.Title
                                        'send to ocp and myriadnetwork
                                        .Ocp?.SendCurrentHourInfo()
                                        ' The hour information is sent only after both stores are
                                        ' updated, so Ocp and Network pick up the new Reference
                                        ' and Title.
                                        .Network?.SendCurrentHourInfo()
                                    End With

                                    Debug.WriteLine($"OUT: {THIS_METHOD} result: '{showInfo.Title}' '{showInfo.Reference}'")
                                    Return New PerformResult(PerformResult.ResultEnum.Success)

                                Else  'failed
                                    Debug.WriteLine($"OUT: {THIS_METHOD} Failed, json deserialized to empty object")
                                    Return New PerformResult(PerformResult.ResultEnum.Failed, "Failed, json deserialized to empty object")
                                End If
                            Catch ex As Exception
                                Debug.WriteLine($"OUT: {THIS_METHOD} Failed to deserialize json")
                                Return New PerformResult(PerformResult.ResultEnum.Failed, $"Failed to deserialize json: {ex.Message}")
                            End Try
                        End If
                    End If
                    ' This is reached only when StationCurrentInformation or the Qae state is
                    ' missing.
                    Debug.WriteLine($"OUT: {THIS_METHOD} result: (station not found)")
                    Return New PerformResult(PerformResult.ResultEnum.NotOpen, "station cannot be found")

                ' Any parsed value with no branch above ends here. The message repeats the verb
                ' exactly as received, not its parsed form.
                Case Else
                    Debug.WriteLine($"OUT: {THIS_METHOD} failed, unknown command")
                    Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, $"invalid verb:{objectVerb}")

            End Select
        End Function

        ''' <summary>
        ''' Each call builds a new list. Each Verb string matches an enum member name, so TryParse
        ''' in HandleOnAirCommand maps it to its branch. Parameters lists the arguments in the same
        ''' order as parametersArray: station id first, then the quoted JSON for the setters. Notes
        ''' gives the quoting rules and an example payload for the two setter verbs.
        ''' </summary>
        Private Shared Function GetAllOnAirCommands() As List(Of CommandDetailsStructure)
            Dim results As New List(Of CommandDetailsStructure) From {
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "RequestControl", .Description = "Requests On-Air Control", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "ReleaseControl", .Description = "Releases On-Air Control", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "GetControlStatus", .Description = "Returns the current control status ", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "GetNowPlayingFull", .Description = "Returns a detailed version of the current Now Playing information", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "GetNowPlayingSimple", .Description = "Returns a simplified version of the current Now Playing information", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "SetNowPlayingSimple", .Description = "Sets the current Now Playing information using the simplified format", .Parameters = "stationId,""jsonArrayOfString""", .Notes = "The json text must be surrounded with double quote marks, and must be an array and therefore enclosed by square brackets. 
                           
If the mediaId is greater than zero, then the MediaItem field will be read from the station database.

Json Example: ""[{""ItemTitle"": ""Currently Playing Song"",""Artists"": [""My First Artist""],""MediaId"": 1234,""ItemType"": ""Song""},{""ItemTitle"": ""Coming up next Link"",""Artists"": [""My Production Company""],""MediaId"": 5678,""ItemType"": ""Link""}]"""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "GetShowInformation", .Description = "Returns the details of the current Show", .Parameters = "stationId", .Notes = ""},
                New CommandDetailsStructure() With {.Area = AreaEnum.OnAir, .Verb = "SetShowInformation", .Description = "Sets the details of the current Show and sends it to OCP/MyriadNetwork", .Parameters = "stationId,""jsonString""", .Notes = "The json string must be surrounded with double quote marks.
                           
Json Example: ""{""Reference"":""showReference"",""Title"":""showTitle""}"""}
            }
            Return results
        End Function
    End Class

End Namespace

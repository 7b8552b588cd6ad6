' Adds split-group and advert-break command handling to the partial Processor class, plus
' catalogues describing the schedule and split-group verbs. HandleSplitsCommand follows a fixed
' path: it parses the verb into SplitsCommandTypeEnum, reads the station id from the first
' parameter, and looks that station up in My.Application.ActiveStations. It then requires the
' station's MyriadNetConnection to exist and be connected. Only after that does it check the
' verb-specific second parameter and call the matching network method, turning the Boolean reply
' into a PerformResult. The two shared catalogue functions only build descriptive
' CommandDetailsStructure lists and hold no state.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Namespace Commands

    Partial Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Builds a new list on every call describing the Schedule-area verbs, their
        ''' comma-separated parameter names and notes. None of these verbs is a case in
        ''' HandleSplitsCommand's Select, so passing one there falls through to the InvalidVerb
        ''' result.
        ''' </summary>
        Private Shared Function GetAllLogCommands() As List(Of CommandDetailsStructure)
            Return New List(Of CommandDetailsStructure) From {
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.Schedule,
                        .Verb = "AutoSchedule",
                        .Description = "Use Auto-Schedule to add a range of hours to the Schedule",
                        .Parameters = "stationId,startLogHour,endLogHour",
                        .Notes = "LogHours can be given as either a date or a parseable date - e.g. 2018-01-30T00:00:00 or NowDay+1NowHour+3 "},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.Schedule,
                        .Verb = "CopyHour",
                        .Description = "Copies an hour from the Schedule Log to another hour in the same station or a different station",
                        .Parameters = "sourceStationId,sourceLogHour,destinationStationId,destinationLogHour,resetAdvertBreaks",
                        .Notes = "resetAdvertBreaks should be set to True or False, LogHours can be given as either a date or a parseable date - e.g. 2018-01-30T00:00:00 or NowDay+1NowHour+3 "},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.Schedule,
                        .Verb = "DeleteHour",
                        .Description = "Deletes the specified hour from the Scheduled Log ",
                        .Parameters = "stationId,logHour",
                        .Notes = "LogHours can be given as either a date or a parseable date - e.g. 2018-01-30T00:00:00 or NowDay+1NowHour+3 "},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.Schedule,
                        .Verb = "MergeAdverts",
                        .Description = "Merges adverts into a range of hours in the Schedule",
                        .Parameters = "stationId,startLogHour,endLogHour",
                        .Notes = "LogHours can be given as either a date or a parseable date - e.g. 2018-01-30T00:00:00 or NowDay+1NowHour+3 "},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.Schedule,
                        .Verb = "RemoveAdverts",
                        .Description = "Removes the adverts from a range of hours in the Schedule",
                        .Parameters = "stationId,startLogHour,endLogHour",
                        .Notes = "LogHours can be given as either a date or a parseable date - e.g. 2018-01-30T00:00:00 or NowDay+1NowHour+3 "}
            }
        End Function


        ''' <summary>
        ''' Checks run in a fixed order: verb, station id, active station, network controller,
        ''' connection, then per-verb parameters. Each early exit calls ExitMethod2 before
        ''' returning, so every EnterMethod2 is matched on every path.
        ''' </summary>
        Friend Function HandleSplitsCommand _
            (objectVerb As String,
            parametersArray() As String,
            commandCaption As String,
            reason As String) As PerformResult
            Dim methodDebugMode As DebugMode = DebugMode.Normal
            EnterMethod2(methodDebugMode, "")
            ' A blank or whitespace verb is rejected before any station lookup, so it reports
            ' NoVerb rather than a station error.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ExitMethod2(DebugMode.Normal, "failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
            End If

            ' If no member matches, TryParse overwrites the preset value with the enum's default,
            ' and the verb reaches no case below.
            Dim actualCommand As SplitsCommandTypeEnum = SplitsCommandTypeEnum.Unknown
            ' Matching ignores case, so "playsplitgroup" selects PlaySplitGroup. A purely numeric
            ' string also parses, giving the member with that value.
            [Enum].TryParse(Of SplitsCommandTypeEnum)(objectVerb, ignoreCase:=True, result:=actualCommand)

            ' The station id always comes from index 0, whatever the verb. With no parameters an
            ' empty string is passed, and a negative result is treated as missing or invalid.
            Dim stationId As Integer = GetStationId _
                (If(parametersArray.Count = 0, "", parametersArray(0)))
            If stationId < 0 Then
                ExitMethod2(DebugMode.Normal, "failed, no station ID or station not open")
                Return New PerformResult _
                    (PerformResult.ResultEnum.MyriadStationControllerException,
                    "Invalid or missing stationId parameter")
            End If

            Dim stationInfo As ActiveStationInfo = Nothing
            ' A station id that parses but is not in the active-stations map fails here with
            ' "station Not Open".
            If My.Application.ActiveStations.TryGetValue(stationId, stationInfo) = False Then
                ExitMethod2(DebugMode.Normal, "failed, station not open")
                Return New PerformResult _
                    (PerformResult.ResultEnum.MyriadStationControllerException,
                    "station Not Open")
            End If

            ' The null-conditional also catches a map entry whose value is Nothing, not just a
            ' missing Network.
            If stationInfo?.Network Is Nothing Then
                ExitMethod2(DebugMode.Normal, "failed, station does not have a Network Controller")
                Return New PerformResult _
                    (PerformResult.ResultEnum.MyriadStationControllerException,
                    "station does not have a Network Controller")
            End If

            Dim network As MyriadNetConnection = stationInfo.Network
            ' Every split and advert command needs a live connection, so a disconnected controller
            ' stops here before any parameters are checked.
            If network.IsConnected = False Then
                ExitMethod2(DebugMode.Normal, "failed, does not have control of Myriad Network")
                Return New PerformResult _
                    (PerformResult.ResultEnum.MyriadStationControllerException,
                    "does not have control of Myriad Network")
            End If

            ' Each case needs at least two parameters: index 0 is the station id already used
            ' above and index 1 is the command's argument.
            Select Case actualCommand
                Case SplitsCommandTypeEnum.PlaySplitGroup
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,groupId)")
                    End If
                    ' Val reads the leading numeric part and CInt rounds to even, so "12abc" gives
                    ' group 12, "abc" gives 0 and "2.5" gives 2.
                    Dim resultPlaySplitGroup As Boolean = network.PlaySplitGroup(CInt(Val(parametersArray(1))))
                    ExitMethod2(DebugMode.Normal, "result: " & resultPlaySplitGroup.ToString)
                    ' On True the result is Success. On False, Nothing converts to the enum's
                    ' default value, and no message is attached.
                    Return New PerformResult _
                        (If(resultPlaySplitGroup, PerformResult.ResultEnum.Success, Nothing))
                ' Same pattern as PlaySplitGroup, but the group id goes to CueSplitGroup.
                Case SplitsCommandTypeEnum.CueSplitGroup
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,groupId)")
                    End If
                    Dim resultCueSplitGroup As Boolean = network.CueSplitGroup(CInt(Val(parametersArray(1))))
                    ExitMethod2(DebugMode.Normal, "result: " & resultCueSplitGroup.ToString)
                    Return New PerformResult _
                        (If(resultCueSplitGroup, PerformResult.ResultEnum.Success, Nothing))
                ' Same pattern as PlaySplitGroup, but the group id goes to DumpSplitGroup.
                Case SplitsCommandTypeEnum.DumpSplitGroup
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,groupId)")
                    End If
                    Dim resultDumpSplitGroup As Boolean = network.DumpSplitGroup(CInt(Val(parametersArray(1))))
                    ExitMethod2(DebugMode.Normal, "result: " & resultDumpSplitGroup.ToString)
                    Return New PerformResult _
                        (If(resultDumpSplitGroup, PerformResult.ResultEnum.Success, Nothing))
                Case SplitsCommandTypeEnum.PlayAdvertBreak
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,breakDateTime)")
                    End If
                    ' ParseDate turns the second parameter into the break's date and time. For the
                    ' advert-break cases this replaces the numeric group id used by the
                    ' split-group cases.
                    Dim breakDateTime As Date = ParseDate(parametersArray(1))
                    ' For Date, Nothing means Date.MinValue, so a parsed value equal to MinValue
                    ' is rejected as "dateTime is not valid".
                    If breakDateTime = Nothing Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.MyriadStationControllerException, "dateTime is not valid")
                    End If
                    ' A value with no kind is treated as local time before conversion. For
                    ' example, on a machine at UTC+1, 01:20 Unspecified becomes 01:20 Local and
                    ' then 00:20 UTC.
                    If breakDateTime.Kind = DateTimeKind.Unspecified Then
                        breakDateTime = DateTime.SpecifyKind(breakDateTime, DateTimeKind.Local)
                    End If
                    ' The network call always receives UTC. A value already of Utc kind passes
                    ' through ToUniversalTime unchanged, and a Local one is shifted by the
                    ' machine's offset.
                    Dim resultPlayAdvertBreak As Boolean = network.PlayAdvertBreak(breakDateTime.ToUniversalTime)
                    ExitMethod2(DebugMode.Normal, "result: " & resultPlayAdvertBreak.ToString)
                    Return New PerformResult _
                        (If(resultPlayAdvertBreak, PerformResult.ResultEnum.Success, Nothing))
                ' Same date handling as PlayAdvertBreak, with the UTC time going to
                ' CueAdvertBreak.
                Case SplitsCommandTypeEnum.CueAdvertBreak
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,groupIndex)")
                    End If
                    ' The second parameter is parsed as a date here, not as a group index.
                    Dim breakDateTime As Date = ParseDate(parametersArray(1))
                    If breakDateTime = Nothing Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.MyriadStationControllerException, "dateTime is not valid")
                    End If
                    If breakDateTime.Kind = DateTimeKind.Unspecified Then
                        breakDateTime = DateTime.SpecifyKind(breakDateTime, DateTimeKind.Local)
                    End If
                    ' The converted UTC value is what identifies the break to the network
                    ' controller.
                    Dim resultCueAdvertBreak As Boolean = network.CueAdvertBreak(breakDateTime.ToUniversalTime)
                    ExitMethod2(DebugMode.Normal, "result: " & resultCueAdvertBreak.ToString)
                    Return New PerformResult _
                        (If(resultCueAdvertBreak, PerformResult.ResultEnum.Success, Nothing))
                ' Same date handling as PlayAdvertBreak, with the UTC time going to
                ' DumpAdvertBreak.
                Case SplitsCommandTypeEnum.DumpAdvertBreak
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.CommandFormatIsWrong, "parameters required: (stationId,groupIndex)")
                    End If
                    ' Unspecified, Local and Utc kinds are treated exactly as in the
                    ' PlayAdvertBreak case.
                    Dim breakDateTime As Date = ParseDate(parametersArray(1))
                    If breakDateTime = Nothing Then
                        ExitMethod2(DebugMode.Normal, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.MyriadStationControllerException, "dateTime is not valid")
                    End If
                    If breakDateTime.Kind = DateTimeKind.Unspecified Then
                        breakDateTime = DateTime.SpecifyKind(breakDateTime, DateTimeKind.Local)
                    End If
                    ' The Boolean reply is mapped to a PerformResult the same way as in the other
                    ' cases.
                    Dim resultDumpAdvertBreak As Boolean = network.DumpAdvertBreak(breakDateTime.ToUniversalTime)
                    ExitMethod2(DebugMode.Normal, "result: " & resultDumpAdvertBreak.ToString)
                    Return New PerformResult _
                        (If(resultDumpAdvertBreak, PerformResult.ResultEnum.Success, Nothing))
            End Select
            ' Reached when the parsed verb matches no case, including Unknown or any enum member
            ' without a branch here. Station validation has already passed by this point.
            ExitMethod2(DebugMode.Normal, "failed, unknown command")
            ' The original verb text, not the parsed enum, is echoed so the caller sees exactly
            ' what was sent.
            Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, "invalid verb:" & objectVerb)
        End Function

        ''' <summary>
        ''' Builds a new list describing the six split-group and advert-break verbs, one for each
        ''' case in HandleSplitsCommand. The parameter order matches the indexes that method reads:
        ''' stationId at 0 and the group id or break date at 1.
        ''' </summary>
        Private Shared Function GetAllSplitsCommands() As List(Of CommandDetailsStructure)
            Return New List(Of CommandDetailsStructure) From {
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "PlaySplitGroup", .Description = "Plays the specified Split Group", .Parameters = "stationId,groupId", .Notes = ""},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "CueSplitGroup", .Description = "Cues the specified Split Group", .Parameters = "stationId,groupId", .Notes = ""},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "DumpSplitGroup", .Description = "Dumps the specified Split Group", .Parameters = "stationId,groupId", .Notes = ""},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "PlayAdvertBreak", .Description = "Plays the specified Advert Break", .Parameters = "stationId,breakDate", .Notes = "breakDate needs to be in the format '2018-12-20T01:20:00' - you can specify a Z suffix to indicate UTC instead of local time"},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "CueAdvertBreak", .Description = "Cues the specified Advert Break", .Parameters = "stationId,breakDate", .Notes = "breakDate needs to be in the format '2018-12-20T01:20:00' - you can specify a Z suffix to indicate UTC instead of local time"},
                New CommandDetailsStructure _
                    With {
                        .Area = AreaEnum.SplitGroups, .Verb = "DumpAdvertBreak", .Description = "Dumps the specified Advert Break", .Parameters = "stationId,breakDate", .Notes = "breakDate needs to be in the format '2018-12-20T01:20:00' - you can specify a Z suffix to indicate UTC instead of local time"}
            }
        End Function

    End Class

End Namespace

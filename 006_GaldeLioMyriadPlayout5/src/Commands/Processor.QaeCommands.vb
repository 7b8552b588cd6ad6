' Turns a text verb plus positional string parameters into calls on a station's audio engine (the
' Qae) and wraps the outcome in a PerformResult. HandleQaeCommand first resolves the station from
' parameter 0 and confirms it has an engine. It then parses the verb into QaeCommandTypeEnum, and
' each case checks its own extra parameters before calling the engine. Async engine operations are
' waited on synchronously, so the caller always receives a finished result. Each return is
' preceded by ___BRDebug.ExitMethod, pairing with the EnterMethod call at the top, and the shared
' helpers build slash-joined enum name lists for error text.
Imports System.ServiceModel
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports Newtonsoft.Json
Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase


    ''' <summary>
    ''' Parameters follow the layout (stationId, ...), with element 0 always naming the station and
    ''' later elements depending on the verb. Validation failures return early with a status and
    ''' message; a verb matching no case reaches the InvalidMethod return at the end.
    ''' </summary>
    Friend Function HandleQaeCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As PerformResult
        ___BRDebug.EnterMethod("HandleQaeCommand")
        If String.IsNullOrWhiteSpace(objectVerb) Then
            ___BRDebug.ExitMethod("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
        End If
        ' An empty array passes an empty string as the station ID; any lookup that yields Nothing
        ' is reported as InvalidObjectId.
        Dim activeStation As ActiveStationInfo = GetActiveStation(If(parametersArray.Count = 0, "", parametersArray(0)))
        If activeStation Is Nothing Then
            ___BRDebug.ExitMethod("failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.InvalidObjectId, "Invalid or missing stationId parameter")
        End If
        If IsNothing(activeStation.Qae) Then
            ___BRDebug.ExitMethod("failed, no Qae")
            Return New PerformResult(PerformResult.ResultEnum.Failed, "No QAE available")
        End If
        Dim opType As QaeCommandTypeEnum = QaeCommandTypeEnum.Unknown
        ' Parsing ignores case, so "go" and "GO" both select Go, and Enum.TryParse also accepts
        ' numeric text that selects a member by value. The Boolean result is not checked; an
        ' unmatched verb falls through the Select to the final InvalidMethod return.
        [Enum].TryParse(objectVerb, True, opType)
        Dim qae As QnxtAudioEngine = activeStation.Qae
        ' Ensures element 0 exists before the cases below; cases needing more values check the
        ' count again themselves.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ___BRDebug.ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "No parameters")
        End If

        Select Case opType
            Case QaeCommandTypeEnum.ChangeMode
                If parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId,mode)")
                End If
                ' Nothing gives the enum's default value, which TryParse overwrites on success.
                Dim mode As QaeModeEnum = Nothing
                If Not [Enum].TryParse(parametersArray(1), True, mode) Then
                    ___BRDebug.ExitMethod("failed, invalid mode: " & parametersArray(1))
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "Invalid mode,valid values are : " & GetValidQaeModesString)
                End If
                ' The mode change is applied at the last highlighted log item sequence and tagged
                ' with the Command reason; a True return maps to CommandCompleted, anything else
                ' to Failed.
                Dim result = qae.ChangeMode(qae.LastHighlightedLogItemSequence, mode, IQae.ChangeModeReasonEnum.Command, False, False, True)
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))
            Case QaeCommandTypeEnum.ToggleMode
                ' Execute gives back no outcome here, so the command reports CommandCompleted once
                ' the call returns.
                Dim result As Boolean = True
                qae.ToggleModeCommand.Execute()
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))
            Case QaeCommandTypeEnum.Go
                ' GoPressed's Boolean decides between CommandCompleted and Failed, with Command
                ' recorded as the reason.
                Dim result = qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.Command)
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))
            Case QaeCommandTypeEnum.PreCue
                ' Pre-cueing is refused while the engine is stopped; this case reuses the
                ' MandatoryParameterMissing status for that refusal.
                If Not qae.QaeState.IsRunning Then
                    ___BRDebug.ExitMethod("QAE is not running")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "QAE is not running")
                End If

                Dim result = True
                ' The call's own outcome is not inspected, so completion is reported whenever it
                ' returns without throwing.
                qae.CheckEnoughMediaItemsFullyCued(True)
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))
            Case QaeCommandTypeEnum.ChangeItemEnding
                If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId,itemIndex,ending)")
                End If
                Dim chainType As LogItemChainTypeEnum = LogItemChainTypeEnum.ChainToOutroSelect
                If Not [Enum].TryParse(parametersArray(2), True, chainType) Then
                    ___BRDebug.ExitMethod("failed, invalid chain: " & parametersArray(2))
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "Invalid ending, valid values are : " & GetValidLogItemChainTypesString)
                End If
                If qae.ActiveItems.ItemsCount <= 0 Then
                    ___BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                End If
                ' Callers use 1-based indexes while QaeItems is 0-based. Val reads the leading
                ' number, so text with no number gives 0 and then -1, which fails the range check.
                ' For example, with 3 items, "3" maps to index 2, while "4" maps to 3, which fails
                ' and returns the message "1 to 3".
                Dim idx As Integer = Val(parametersArray(1)) - 1
                If Not IsInRange(idx, 0, qae.ActiveItems.ItemsCount - 1) Then
                    ___BRDebug.ExitMethod("failed, not a valid itemIndex")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format("itemIndex not valid, current valid values:1 to {0}", qae.ActiveItems.ItemsCount))
                End If
                Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(idx)
                ' Only items with a log item, a nonzero Reference and a chain type can be changed;
                ' the same rule guards ToggleItemEnding.
                If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse item.HasChainType = False Then
                    ___BRDebug.ExitMethod("failed, not an item that can have the chain type changed")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "item's chain type cannot be changed")
                End If
                ' GetAwaiter().GetResult blocks this thread until the async change finishes and
                ' rethrows any exception directly rather than wrapped in an AggregateException.
                Dim result = qae.ChangeItemChainTypeAsync(item, chainType).GetAwaiter.GetResult
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))


            ' Same index and eligibility checks as ChangeItemEnding, but no ending is supplied;
            ' the engine chooses the next chain type itself.
            Case QaeCommandTypeEnum.ToggleItemEnding
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId,itemIndex)")
                End If

                If qae.ActiveItems.ItemsCount <= 0 Then
                    ___BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                End If
                Dim idx1 As Integer = Val(parametersArray(1)) - 1
                If Not IsInRange(idx1, 0, qae.ActiveItems.ItemsCount - 1) Then
                    ___BRDebug.ExitMethod("failed, not a valid itemIndex")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format("itemIndex not valid, current valid values:1 to {0}", qae.ActiveItems.ItemsCount))
                End If
                Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(idx1)
                If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse item.HasChainType = False Then
                    ___BRDebug.ExitMethod("failed, not an item that can have the chain type toggled")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "item chain type cannot be toggled")
                End If
                Dim result = qae.ToggleItemChainTypeAsync(item).GetAwaiter.GetResult
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))

            ' Takes the 1-based item index and an optional third parameter naming the dump type.
            Case QaeCommandTypeEnum.DumpItem
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId,itemIndex)")
                End If
                If qae.ActiveItems.ItemsCount <= 0 Then
                    ___BRDebug.ExitMethod("failed, nothing currently in qae")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                End If
                Dim idx2 As Integer = Val(parametersArray(1)) - 1
                If Not IsInRange(idx2, 0, qae.ActiveItems.ItemsCount - 1) Then
                    ___BRDebug.ExitMethod("failed, not a valid itemIndex")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format("itemIndex not valid, current valid values:1 to {0}", qae.ActiveItems.ItemsCount))
                End If
                Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(idx2)
                ' Unlike the ending commands, dumping does not require the item to have a chain
                ' type.
                If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 Then
                    ___BRDebug.ExitMethod("failed, not a dumpable item")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "item is not Dumpable")
                End If
                ' If the third parameter is absent or not a valid name, dumpMode keeps the enum's
                ' default value, because TryParse also yields the default on failure.
                Dim dumpMode As QaeBase.DumpTypeEnum = Nothing
                If parametersArray.Count >= 3 Then
                    [Enum].TryParse(parametersArray(2), True, dumpMode)
                End If
                ' The engine receives the 0-based index rather than the item object resolved
                ' above.
                Dim result = qae.DumpItemAsync(idx2, dumpMode, True).GetAwaiter.GetResult
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))

            Case QaeCommandTypeEnum.FadeAllCompletingItems
                If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId,fadeDuration)")
                End If
                ' Val accepts fractional seconds, so "2.5" fades over 2.5 seconds; "0", negative
                ' values or non-numeric text give zero or less and are rejected.
                Dim fadeDurationSeconds As Double = Val(parametersArray(1))
                If fadeDurationSeconds <= 0.0 Then
                    ___BRDebug.ExitMethod("failed, not a valid fadeDuration")
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "not a valid fadeDuration, must be greater than zero")
                End If
                Dim result = True
                qae.FadeAllCompletingItems(TimeSpan.FromSeconds(fadeDurationSeconds))
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))

            Case QaeCommandTypeEnum.CloseAllCompletingItems
                ' Only the station ID is needed, and the check before the Select already
                ' guarantees it.
                If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                    ___BRDebug.ExitMethod("failed, not enough params")
                    Return New PerformResult(PerformResult.ResultEnum.MandatoryParameterMissing, "parameters required: (stationId)")
                End If
                Dim result = True
                qae.CloseAllCompletingItems()
                ___BRDebug.ExitMethod("result: " & result.ToString)
                Return New PerformResult(If(result = True, PerformResult.ResultEnum.CommandCompleted, PerformResult.ResultEnum.Failed))

            Case QaeCommandTypeEnum.GetStatus
                ' The JSON payload carries the station ID and current mode; Json.NET serialises it
                ' and the message field stays empty.
                Dim jsonResult As New QaeStatusResult(activeStation.StationInfo.StationId)
                jsonResult.Mode = qae.QaeState.Mode
                ___BRDebug.ExitMethod("success")
                Return New PerformResult(PerformResult.ResultEnum.CommandCompleted, "", JsonConvert.SerializeObject(jsonResult))

            Case QaeCommandTypeEnum.GetMode
                ___BRDebug.ExitMethod("success")
                ' Returns the mode as its plain enum name rather than JSON.
                Return New PerformResult(PerformResult.ResultEnum.CommandCompleted, "", qae.QaeState.Mode.ToString)

            ' Falls out of the Select to the InvalidMethod return below.
            Case Else

        End Select
        ___BRDebug.ExitMethod("failed, unknown command")
        Return New PerformResult(PerformResult.ResultEnum.InvalidMethod, "invalid verb:" & objectVerb)
    End Function

    ''' <summary>
    ''' Lists every LogItemChainTypeEnum name, in the enum's value order, joined by "/" (for example
    ''' "A/B/C" for members A, B and C). It is used in the invalid ending message.
    ''' </summary>
    Private Shared Function GetValidLogItemChainTypesString() As String
        Dim valuesList As List(Of String) = (From c In [Enum].GetValues(GetType(LogItemChainTypeEnum))
                                             Let a = CType(c, LogItemChainTypeEnum)
                                             Select s = a.ToString).ToList
        Return String.Join("/", valuesList)
    End Function
    ''' <summary>
    ''' Builds the same slash-joined name list for QaeBase.DumpTypeEnum.
    ''' </summary>
    Private Shared Function GetValidDumpModeString() As String
        Dim valuesList As List(Of String) = (From c In [Enum].GetValues(GetType(QaeBase.DumpTypeEnum))
                                             Let a = CType(c, QaeBase.DumpTypeEnum)
                                             Select s = a.ToString).ToList
        Return String.Join("/", valuesList)
    End Function


End Class

End Namespace

' Handles remote commands for the Station area and the segment editor view area, and builds the
' list of verbs each area accepts. Station commands turn the verb into StationCommandTypeEnum,
' check multi-station mode and the ActiveStations collection on My.Application, and then open or
' close stations by running OpenStation or CloseStation on the application dispatcher. Segment
' editor view commands check the verb and the station parameter, pack them into a sChannelCmd, and
' pass it to the HandleSegEditViewCommand overload on the dispatcher thread. Every return in both
' handlers is preceded by an ExitMethod2 log call, so each exit path is traced.
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadDatabaseCore5

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

#Region "Enums"

    ''' <summary>
    ''' Verbs for the Station area, matched without regard to case. Unknown must stay the first
    ''' member (value 0), because a failed Enum.TryParse leaves the default value, and that value
    ''' falls into Case Else as an invalid verb.
    ''' </summary>
    Friend Enum StationCommandTypeEnum
        Unknown
        Open
        Close
        GetActiveStationId
    End Enum

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns a PerformResult whose value is the station id for GetActiveStationId. For Open and
    ''' Close it returns Success or Error, based on the Boolean that OpenStation or CloseStation
    ''' returns on the dispatcher thread.
    ''' </summary>
    Friend Function HandleStationCommand(objectVerb As String, parametersArray() As String, commandCaption As String,
                                         reason As String) As PerformResult
        EnterMethod2()

        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod2(DebugMode.Normal, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.FailedMissingVerb, "No Verb")
        End If

        Dim app As Application = My.Application
        Dim commandType As StationCommandTypeEnum = StationCommandTypeEnum.Unknown
        ' The TryParse return value is ignored, so an unparsable verb stays Unknown. Numeric text
        ' also parses: "1" becomes Open, and "7" becomes an undefined value that reaches Case
        ' Else.
        [Enum].TryParse(objectVerb, True, commandType)

        ' GetActiveStationId is handled before the parameter check, so it works with an empty or
        ' missing parameters array.
        If commandType = StationCommandTypeEnum.GetActiveStationId Then
            ' parameters not required
            If My.Application.PlayoutSettings.MultiStationEnabled Then
                ExitMethod2(DebugMode.Normal, "failed, cannot return StationID in Multi-Station Mode")
                ' The failure result still carries -1 as its value, the same value used when no
                ' station is open. Callers must check the result code as well as the value.
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Cannot return StationId in Multi-Station mode", -1)
            ElseIf app.ActiveStations.Count = 0 Then
                ExitMethod2(DebugMode.Normal, "no station is open")
                Return New PerformResult(PerformResult.ResultEnum.Success, "no station is open", -1)
            Else
                ' Takes the id of the first entry in ActiveStations; the count check above
                ' guarantees at least one entry.
                Dim activeStationId As Integer = app.ActiveStations.Values.First.StationInfo.StationId
                ExitMethod2(DebugMode.Normal, "result: " & activeStationId.ToString)
                Return New PerformResult(PerformResult.ResultEnum.Success, "", activeStationId)
            End If
        End If

        ' Every verb other than GetActiveStationId needs at least one parameter, and only the
        ' first one is read.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ExitMethod2(DebugMode.Normal, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, "No parameters")
        End If

        ' A negative id is rejected by Open. Close treats -1 as a request to close every open
        ' station.
        Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)))

        Select Case commandType
            Case StationCommandTypeEnum.Open
                ' Open/Close Station
                If My.Application.PlayoutSettings.MultiStationEnabled Then
                    ExitMethod2(DebugMode.Normal, "failed, cannot open/close stations in Multi-Station Mode")
                    Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Cannot open/close stations in Multi-Station mode")
                End If

                If stationId < 0 Then
                    ExitMethod2(DebugMode.Normal, "failed, invalid stationId: " & stationId)
                    Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, "Invalid stationId, valid values are : " & GetValidStationIdsString())
                End If

                ' already open?
                If app.ActiveStations.ContainsKey(stationId) Then
                    ExitMethod2(DebugMode.Normal, "nothing to do, already open")
                    Return New PerformResult(PerformResult.ResultEnum.Success, "Station is already open")
                End If

                ' Enforces the licensed station limit. For example, with MaximumNumberQae = 1 and
                ' one station already open, a second Open returns Error without touching the
                ' database. Opening a station that is already open was accepted above, before this
                ' check.
                If app.ActiveStations.Count >= app.AllowedFeatures.MaximumNumberQae Then
                    ExitMethod2(DebugMode.Normal, "Maximum number of stations are already open")
                    Return New PerformResult(PerformResult.ResultEnum.Error, "Maximum number of stations are already open")

                End If

                Dim oStationInfo As MyriadDatabaseCore5.StationInfo = Nothing
                ' A non-negative id can still be unknown to the database. This second lookup gives
                ' the same invalid-id message as the negative-id check.
                If Not app.MyriadDatabase.Stations.TryGetValue(stationId, oStationInfo) Then
                    ExitMethod2(DebugMode.Normal, "failed, invalid stationId: " & stationId)
                    Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, "Invalid stationId, valid values are : " & GetValidStationIdsString())
                End If

                ' Dispatcher.Invoke runs OpenStation synchronously on the dispatcher thread and
                ' returns its Boolean, so this call blocks until the open finishes.
                Dim performActionResult As Boolean = app.Dispatcher.Invoke(Function() app.OpenStation(oStationInfo, Nothing))
                ExitMethod2(DebugMode.Normal, "result: " & performActionResult.ToString())
                Return New PerformResult(If(performActionResult, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Error))

            Case StationCommandTypeEnum.Close
                ' Open/Close Station
                If My.Application.PlayoutSettings.MultiStationEnabled Then
                    ExitMethod2(DebugMode.Normal, "failed, cannot open/close stations in Multi-Station Mode")
                    Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Cannot open/close stations in Multi-Station mode")
                End If


                ' nothing to do
                If app.ActiveStations.Count = 0 Then
                    ExitMethod2(DebugMode.Normal, "nothing to do, no station is open anyway")
                    Return New PerformResult(PerformResult.ResultEnum.Success, "nothing to do, no station is open")
                End If

                ' close all
                If stationId = -1 Then
                    Dim result As Boolean = False
                    ' ToList copies the open stations first, so the loop does not enumerate the
                    ' live ActiveStations collection while each CloseStation call runs.
                    For Each xStationControl As ActiveStationInfo In app.ActiveStations.Values.ToList()
                        ' The overall result is True if any single close succeeds. For example,
                        ' with two open stations where one closes and one refuses, the command
                        ' still reports Success.
                        If app.Dispatcher.Invoke(Function() app.CloseStation(xStationControl, Application.CloseStationReasonEnum.Command, False)) Then
                            result = True
                        End If
                    Next
                    ExitMethod2(DebugMode.Normal, "result: " & result.ToString())
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Error))
                End If

                ' already closed?
                If Not app.ActiveStations.ContainsKey(stationId) Then
                    ExitMethod2(DebugMode.Normal, "success, station is not open")
                    Return New PerformResult(PerformResult.ResultEnum.Success, "Station is not open")
                End If

                ' The station is looked up by key here because the ContainsKey check above
                ' guarantees it exists.
                Dim performActionResult As Boolean = app.Dispatcher.Invoke(Function() app.CloseStation(app.ActiveStations(stationId), Application.CloseStationReasonEnum.Command, False))
                ExitMethod2(DebugMode.Normal, "result: " & performActionResult.ToString())
                Return New PerformResult(If(performActionResult, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Error))

            Case Else
                ' unknown command
                ExitMethod2(DebugMode.Normal, "failed, unknown command")
                ' Reached for Unknown and for any numeric verb outside the enum's named values.
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidVerb, "invalid verb:" & objectVerb)
        End Select
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Describes the three Station verbs for command listings; the verb text matches the
    ''' StationCommandTypeEnum names.
    ''' </summary>
    Private Shared Function GetAllStationCommands() As List(Of CommandDetailsStructure)
        Dim result As List(Of CommandDetailsStructure) = New List(Of CommandDetailsStructure) From {
            New CommandDetailsStructure() With {
                .Area = AreaEnum.Station,
                .Verb = "Open",
                .Description = "Opens the specified Station using it's Station Id number",
                .Parameters = "stationId",
                .Notes = "Cannot be used in Multi-Station mode"},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.Station,
                .Verb = "Close",
                .Description = "Closes the specified Station. Set stationId to -1 to close any open Station",
                .Parameters = "stationId",
                .Notes = "Cannot be used in Multi-Station mode"},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.Station,
                .Verb = "GetActiveStationId",
                .Description = "Returns the ID of the Active Station",
                .Parameters = "stationId",
                .Notes = "Returns -1 if no station is open, cannot be used in Multi-Station mode"}}

        Return result
    End Function

    ''' <summary>
    ''' Checks the verb and the station parameter on the caller's thread. It then hands a filled
    ''' sChannelCmd to the HandleSegEditViewCommand overload, running on the dispatcher thread, and
    ''' returns that overload's PerformResult unchanged.
    ''' </summary>
    Friend Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String, commandCaption As String,
                                             reason As String) As PerformResult
        ' OpenSegueEditor / CloseSegueEditor / ToggleSegueEditor (for stationId)
        Dim data As Processor.sChannelCmd = New Processor.sChannelCmd() With {
            .objectVerb = objectVerb}

        EnterMethod2()

        ' Only an empty or blank verb is rejected here. A verb that does not parse is still passed
        ' on as Unknown for the overload to handle.
        If String.IsNullOrWhiteSpace(data.objectVerb) = True Then
            ExitMethod2(DebugMode.Normal, "failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.FailedMissingVerb, "No Verb")
        End If

        data.commandType = Processor.SegEditViewCommandTypeEnum.Unknown
        ' As in the Station handler, a failed parse leaves commandType at Unknown, and the
        ' TryParse return value is ignored.
        [Enum].TryParse(data.objectVerb, True, data.commandType)

        ' Every segment editor view verb needs a station id as its first parameter.
        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            ExitMethod2(DebugMode.Normal, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, "No parameters")
        End If

        ' Resolves the parameter straight to an open station, so a valid id for a closed station
        ' gives the same failure as a missing id.
        data.oStationControl = GetActiveStation(If(parametersArray.Count = 0, "", parametersArray(0)))

        If data.oStationControl Is Nothing Then
            ' no stationId or station is not open
            ExitMethod2(DebugMode.Normal, "failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Invalid or missing stationId parameter")
        End If

        ' Runs the overload synchronously on the dispatcher thread and blocks until its
        ' PerformResult is ready; data carries the verb, the parsed command type and the station
        ' across the thread change.
        Dim commandResult As PerformResult = My.Application.Dispatcher.Invoke(Function() HandleSegEditViewCommand(data))
        ExitMethod2(DebugMode.Normal, "result: " & commandResult.ToString)
        Return commandResult
    End Function

    ''' <summary>
    ''' Describes the five segment editor view verbs for command listings. Each takes a stationId,
    ''' which must refer to an open station for HandleSegEditViewCommand to proceed.
    ''' </summary>
    Private Shared Function GetAllSegEditViewCommands() As List(Of CommandDetailsStructure)
        Dim result As List(Of CommandDetailsStructure) = New List(Of CommandDetailsStructure) From {
            New CommandDetailsStructure() With {
                .Area = AreaEnum.SegmentEditorView,
                .Verb = "OpenPopupSegueEditor",
                .Description = "Opens the Popup Segue Editor",
                .Parameters = "stationId",
                .Notes = ""},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.SegmentEditorView,
                .Verb = "ClosePopupSegueEditor",
                .Description = "Closes the Popup Segue Editor",
                .Parameters = "stationId",
                .Notes = ""},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.SegmentEditorView,
                .Verb = "TogglePopupSegueEditor",
                .Description = "Opens/Closes the Popup Segue Editor",
                .Parameters = "stationId",
                .Notes = ""},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.SegmentEditorView,
                .Verb = "NextStep",
                .Description = "Performs the next 'step' in a Segue Editor workflow",
                .Parameters = "stationId",
                .Notes = ""},
            New CommandDetailsStructure() With {
                .Area = AreaEnum.SegmentEditorView,
                .Verb = "StartNewVoiceLink",
                .Description = "Starts a new Voice Link",
                .Parameters = "stationId",
                .Notes = ""}}

        Return result
    End Function

#End Region

End Class
End Namespace

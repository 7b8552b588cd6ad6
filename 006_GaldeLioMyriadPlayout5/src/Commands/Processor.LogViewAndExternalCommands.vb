Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' A segue editor command as checked on the calling thread, for the editor's work on the UI thread.
    ''' </summary>
    Private Structure sChannelCmd
        Dim objectVerb As String
        Dim commandType As SegEditViewCommandTypeEnum
        Dim oStationControl As ActiveStationInfo
    End Structure

    ''' <summary>
    ''' Forwards the structure's three fields to the overload of the same name, which does the
    ''' actual work.
    ''' </summary>
    Private Function HandleSegEditViewCommand(data As sChannelCmd) As PerformResult
        Return HandleSegEditViewCommand(data.commandType, data.objectVerb, data.oStationControl)
    End Function

    ''' <summary>
    ''' The stations of the database, as "1,2,5".
    ''' </summary>
    Private Function GetValidStationIdsString() As String
        ' Joins the database's station keys in the collection's own order; a database with no
        ' stations gives an empty string.
        Return String.Join(",", My.Application.MyriadDatabase.Stations.Keys)
    End Function

    ''' <summary>
    ''' Opens a file, program or web address as the shell does: Open(path[,arguments]),
    ''' OpenWithStyle(path,windowStyle[,arguments]) with a ProcessWindowStyle name.
    ''' </summary>
    Friend Function HandleExternalCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As PerformResult
        ' Each return path below calls ExitMethod2 before returning, so each EnterMethod2 here is
        ' paired with exactly one exit.
        EnterMethod2()
        Dim commandType As ExternalCommandTypeEnum = ExternalCommandTypeEnum.Unknown
        ' The result of TryParse is ignored. On failure it stores the enum's zero value, so the
        ' check below treats a bad verb as unknown only when Unknown is that zero value.
        [Enum].TryParse(objectVerb, True, commandType)
        If commandType = ExternalCommandTypeEnum.Unknown Then
            ExitMethod2(DebugMode.Normal, "failed, unknown command")
            Return New PerformResult(PerformResult.ResultEnum.FailedInvalidVerb, "invalid verb:" & objectVerb)
        End If
        ' OpenWithStyle puts the window style at index 1, which pushes the optional arguments to
        ' index 2. Open has its arguments at index 1.
        Dim withStyle As Boolean = (commandType = ExternalCommandTypeEnum.OpenWithStyle)
        Dim argumentsIndex As Integer = If(withStyle, 2, 1)
        ' argumentsIndex also serves as the minimum parameter count. For example, OpenWithStyle
        ' with only a path has Count 1, which is less than 2, so it fails here, as does a blank
        ' path.
        If parametersArray Is Nothing OrElse parametersArray.Count < argumentsIndex OrElse String.IsNullOrWhiteSpace(parametersArray(0)) Then
            ExitMethod2(DebugMode.Normal, "failed, missing parameters")
            Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, If(withStyle, "parameters required: (path,windowStyle)", "parameters required: (path)"))
        End If
        Dim style As ProcessWindowStyle = ProcessWindowStyle.Normal
        ' The style stays Normal for Open. For OpenWithStyle the parse ignores case, so "hidden"
        ' is accepted.
        If withStyle AndAlso Not [Enum].TryParse(parametersArray(1), True, style) Then
            ExitMethod2(DebugMode.Normal, "failed, invalid windowStyle: " & parametersArray(1))
            Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Invalid windowStyle, valid values are : " & String.Join("/", [Enum].GetNames(GetType(ProcessWindowStyle))))
        End If
        Try
            ' UseShellExecute lets the shell pick the program for a document or web address. Only
            ' the single parameter at argumentsIndex is passed as arguments, an absent one becomes
            ' an empty string, and any later parameters are ignored.
            Process.Start(New ProcessStartInfo(parametersArray(0), If(parametersArray.Count > argumentsIndex, parametersArray(argumentsIndex), "")) With {.UseShellExecute = True, .WindowStyle = style})
            ExitMethod2(DebugMode.Normal, "success")
            Return New PerformResult(PerformResult.ResultEnum.Success)
        Catch ex As Exception
            ExitMethod2(DebugMode.Normal, "failed: " & ex.Message)
            Return New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The verbs here must match the ExternalCommandTypeEnum names, because the handler parses the
    ''' incoming verb against that enum.
    ''' </summary>
    Private Shared Function GetAllExternalCommands() As List(Of CommandDetailsStructure)
        Return GetCommandDetails(AreaEnum.External, {
            {"Open", "Opens a file, program or web address as Windows would", "path,arguments"},
            {"OpenWithStyle", "Opens a file, program or web address in a window of the given style (Normal, Hidden, Minimized, Maximized)", "path,windowStyle,arguments"}})
    End Function

    ''' <summary>
    ''' Drives the station's log view (stationId first, -1 for the open station): moves it, acts on
    ''' its highlit item, opens or closes the segue editor. The view's work runs on the UI thread.
    ''' </summary>
    Friend Function HandleLogViewCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As PerformResult
        EnterMethod2()
        Dim commandType As LogViewCommandTypeEnum = LogViewCommandTypeEnum.Unknown
        [Enum].TryParse(objectVerb, True, commandType)
        ' The IsDefined check rejects numeric text such as "999", which TryParse accepts even
        ' though no enum member has that value.
        If commandType = LogViewCommandTypeEnum.Unknown OrElse Not [Enum].IsDefined(GetType(LogViewCommandTypeEnum), commandType) Then
            ExitMethod2(DebugMode.Normal, "failed, unknown command")
            Return New PerformResult(PerformResult.ResultEnum.FailedInvalidVerb, "invalid verb:" & objectVerb)
        End If
        ' With no parameters, GetStationId receives an empty string. Only one further parameter is
        ' used, at index 1: a time or an ending.
        Dim stationId As Integer = GetStationId(If(parametersArray Is Nothing OrElse parametersArray.Count = 0, "", parametersArray(0)))
        Dim parameter As String = If(parametersArray IsNot Nothing AndAlso parametersArray.Count > 1, parametersArray(1), "")
        Dim result As PerformResult
        ' The mapping depends on enum order. Each member from OpenSegueEditor upward maps by its
        ' offset, so the member after OpenSegueEditor becomes the one after OpenPopupSegueEditor,
        ' and both enums must stay in the same order.
        If commandType >= LogViewCommandTypeEnum.OpenSegueEditor Then
            Dim station As ActiveStationInfo = GetActiveStation(CStr(stationId))
            Dim segEditType = CType(commandType - LogViewCommandTypeEnum.OpenSegueEditor + SegEditViewCommandTypeEnum.OpenPopupSegueEditor, SegEditViewCommandTypeEnum)
            ' Dispatcher.Invoke blocks this thread until the UI thread has run the handler, so the
            ' caller receives the handler's actual result.
            result = If(station Is Nothing, New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Invalid or missing stationId parameter"),
                        My.Application.Dispatcher.Invoke(Function() HandleSegEditViewCommand(segEditType, objectVerb, station)))
        Else
            ' Only the first LogView tile found for the station is driven; any other log views of
            ' that station are left alone.
            Dim view As LogView = My.Application.GetFirstViewTileOfType(Of LogView)(stationId)
            result = If(view Is Nothing, New PerformResult(PerformResult.ResultEnum.NoTarget, "no Log View available"),
                        My.Application.Dispatcher.Invoke(Function() DoLogViewCommand(view, commandType, parameter)))
        End If
        ExitMethod2(DebugMode.Normal, "result: " & result.ToString)
        Return result
    End Function

    Private Function DoLogViewCommand(view As LogView, commandType As LogViewCommandTypeEnum, parameter As String) As PerformResult
        ' The highlit item is read once, before any command runs. It may be Nothing, and only the
        ' commands that act on an item check it.
        Dim item As LogItem = view.VisibleLogViewItems.HighlitItem
        Select Case commandType
            Case LogViewCommandTypeEnum.Home : view.JumpToNowCommand.Execute(PlayoutCoreShared.DelegateCommandCallerTypeEnum.ExternalCommand)
            Case LogViewCommandTypeEnum.JumpToTime, LogViewCommandTypeEnum.JumpToNearestHour
                ' Only JumpToTime requires a time. JumpToNearestHour with no parameter rounds the
                ' current time instead.
                If commandType = LogViewCommandTypeEnum.JumpToTime AndAlso parameter = "" Then Return New PerformResult(PerformResult.ResultEnum.FailedMissingParameters, "parameters required: (stationId,time)")
                Dim time As Date = If(parameter > "", ParseDate(parameter), Date.Now)
                ' A failed ParseDate is detected as Date.MinValue, which is the same value as
                ' Nothing for a Date.
                If time = Date.MinValue Then Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Invalid time: " & parameter)
                ' Rounds half up to a whole hour: 14:29 gives floor(14.48 + 0.5) = 14, so 14:00,
                ' while 14:30 gives 15:00. At 23:45 the result is 24, which AddHours carries into
                ' the next day at 00:00.
                If commandType = LogViewCommandTypeEnum.JumpToNearestHour Then time = time.Date.AddHours(Math.Floor(time.TimeOfDay.TotalHours + 0.5))
                ' The returned task is not awaited, so Success is reported as soon as the jump has
                ' been started.
                view.JumpToAsync(time.ToUniversalTime())
            Case LogViewCommandTypeEnum.PreviousHour : view.JumpToPreviousHourStartCommand.Execute()
            Case LogViewCommandTypeEnum.NextHour : view.JumpToNextHourStartCommand.Execute()
            Case LogViewCommandTypeEnum.PageUp : view.ScrollPageUpCommand.Execute()
            Case LogViewCommandTypeEnum.PageDown : view.ScrollPageDownCommand.Execute()
            Case LogViewCommandTypeEnum.ScrollUp : view.ScrollItemUpCommand.Execute()
            Case LogViewCommandTypeEnum.ScrollDown : view.ScrollItemDownCommand.Execute()
            ' This depends on the nine members staying consecutive in the help-list order. offset
            ' \ 3 gives the action and offset Mod 3 gives the section. For example,
            ' ItemQuickCueExtro has offset 5, giving action 1 (cue) and section 2 (extro).
            Case LogViewCommandTypeEnum.ItemPreview To LogViewCommandTypeEnum.ItemQuickPlayExtro
                Dim offset As Integer = commandType - LogViewCommandTypeEnum.ItemPreview
                Return PlayLogViewItem(view, item, offset \ 3, offset Mod 3)
            Case Else
                ' Every command that reaches this point acts on the highlit item, so with none
                ' highlit the command is rejected before any of them runs.
                If item Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.NoTarget, "no item highlit")
                Select Case commandType
                    Case LogViewCommandTypeEnum.ItemDelete : view.DeleteItemCommand.Execute(item)
                    Case LogViewCommandTypeEnum.ItemToggleDelete : view.SoftDeleteRestoreItemCommand.Execute(item)
                    Case LogViewCommandTypeEnum.ItemToggleEnding : view.ToggleItemChainTypeCommand.Execute(item)
                    Case LogViewCommandTypeEnum.ItemChangeEnding
                        Dim chainType As LogItemChainTypeEnum
                        If Not [Enum].TryParse(parameter, True, chainType) Then Return New PerformResult(PerformResult.ResultEnum.FailedInvalidParameters, "Invalid ending, valid values are : " & GetValidLogItemChainTypesString())
                        Dim qae As QnxtAudioEngine = view.Qae
                        ' Finds the engine item built from this log item by matching Reference.
                        ' The ?. operators give Nothing when the view has no engine and skip
                        ' engine items that have no log item.
                        Dim qaeItem As QaeBaseItem = qae?.ActiveItems.GetAllItems().FirstOrDefault(Function(q) q.LogItem?.Reference = item.Reference)
                        ' An item already in the engine is changed through the engine; otherwise
                        ' the log is changed by the item's sequence. Neither async call is awaited
                        ' before Success is returned.
                        If qaeItem IsNot Nothing Then
                            qae.ChangeItemChainTypeAsync(qaeItem, chainType)
                        ElseIf qae?.FullLog IsNot Nothing Then
                            qae.FullLog.SetItemChainTypeAsync(item.ItemSequence, chainType, True)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.NoTarget, "no log for the item")
                        End If
                End Select
        End Select
        Return New PerformResult(PerformResult.ResultEnum.Success)
    End Function

    ''' <summary>
    ''' Cues the highlit item's media on the view's engine, from its hook (section 1) or extro
    ''' (section 2); action 0 then plays it in preview mode, 1 leaves it cued, 2 plays it.
    ''' </summary>
    Private Shared Function PlayLogViewItem(view As LogView, item As LogItem, action As Integer, section As Integer) As PerformResult
        ' media is Nothing when no item is highlit, MediaId is zero or negative, the view has no
        ' database, or the read yields Nothing.
        Dim media As MediaItem = If(item Is Nothing OrElse item.MediaId <= 0 OrElse view.MyriadDatabase Is Nothing, Nothing, view.MyriadDatabase.Media.ReadItem(item.MediaId))
        If media Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.NoTarget, "no media item highlit")
        Dim player As MediaPlayerBase = PlayoutCoreShared.QuickCueMediaItem(media, owner:=view.MediaEngine, myriadDatabase:=view.MyriadDatabase)
        If player Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.Failed, "could not cue the item")
        ' PreviewMode is set before the seek and Play, so action 0 plays in preview mode.
        If action = 0 Then player.PreviewMode = True
        ' Section 0 leaves the player at its cue position. Section 1 seeks to the start of the
        ' hook and section 2 to the start of the extro.
        If section > 0 Then player.SeekActualPosition(If(section = 1, media.Hook, media.Extro).Start)
        ' OrElse short-circuits, so a cue (action 1) never calls Play and reports Success. For
        ' actions 0 and 2, the Boolean from Play decides between Success and Failed.
        Return New PerformResult(If(action = 1 OrElse player.Play(), PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
    End Function

    ''' <summary>
    ''' The item rows are listed in the order that the offset arithmetic in DoLogViewCommand relies
    ''' on: preview, then cue, then play, each as plain, hook and extro.
    ''' </summary>
    Private Shared Function GetAllLogViewCommands() As List(Of CommandDetailsStructure)
        Return GetCommandDetails(AreaEnum.LogView, {
            {"Home", "Moves the Log View to the item playing now", "stationId"},
            {"JumpToTime", "Moves the Log View to the item at the given time", "stationId,time"},
            {"JumpToNearestHour", "Moves the Log View to the start of the hour nearest the given time (or now)", "stationId,time"},
            {"PreviousHour", "Moves the Log View to the start of the previous hour", "stationId"},
            {"NextHour", "Moves the Log View to the start of the next hour", "stationId"},
            {"PageUp", "Scrolls the Log View up a page", "stationId"},
            {"PageDown", "Scrolls the Log View down a page", "stationId"},
            {"ScrollUp", "Scrolls the Log View up an item", "stationId"},
            {"ScrollDown", "Scrolls the Log View down an item", "stationId"},
            {"ItemPreview", "Previews the highlighted item", "stationId"},
            {"ItemPreviewHook", "Previews the highlighted item from its Hook", "stationId"},
            {"ItemPreviewExtro", "Previews the highlighted item from its Extro", "stationId"},
            {"ItemQuickCue", "Cues the highlighted item into a player", "stationId"},
            {"ItemQuickCueHook", "Cues the highlighted item into a player at its Hook", "stationId"},
            {"ItemQuickCueExtro", "Cues the highlighted item into a player at its Extro", "stationId"},
            {"ItemQuickPlay", "Plays the highlighted item in a player", "stationId"},
            {"ItemQuickPlayHook", "Plays the highlighted item in a player from its Hook", "stationId"},
            {"ItemQuickPlayExtro", "Plays the highlighted item in a player from its Extro", "stationId"},
            {"ItemDelete", "Deletes the highlighted item", "stationId"},
            {"ItemToggleDelete", "Soft deletes the highlighted item, or restores it", "stationId"},
            {"ItemToggleEnding", "Toggles the ending of the highlighted item", "stationId"},
            {"ItemChangeEnding", "Sets the ending of the highlighted item", "stationId,ending"},
            {"OpenSegueEditor", "Opens the Popup Segue Editor on the highlighted item", "stationId"},
            {"CloseSegueEditor", "Closes the Popup Segue Editor", "stationId"},
            {"ToggleSegueEditor", "Opens/Closes the Popup Segue Editor", "stationId"}})
    End Function

    ''' <summary>
    ''' The help entries of an area from rows of verb, description and parameters.
    ''' </summary>
    Private Shared Function GetCommandDetails(area As AreaEnum, rows As String(,)) As List(Of CommandDetailsStructure)
        ' GetLength(0) counts the rows, and each row supplies verb, description and parameters at
        ' columns 0 to 2, so every row needs at least three columns.
        Return Enumerable.Range(0, rows.GetLength(0)).Select(Function(i) New CommandDetailsStructure With {.Area = area, .Verb = rows(i, 0), .Description = rows(i, 1), .Parameters = rows(i, 2)}).ToList()
    End Function

    Partial Public Class PlayerStatusResult
        ''' <summary>
        ''' Copies the player's values once, at construction, so later changes to the player are not
        ''' reflected. A player with no media item gives a Nothing title.
        ''' </summary>
        Public Sub New(stationId As Integer, player As MediaPlayerBase)
            Me.StationId = stationId
            PlayerIndex = player.Reference
            MediaId = player.MediaId
            ItemTitle = player.State.MediaItem?.ItemTitle
            Status = player.State.Status
        End Sub
    End Class

End Class
End Namespace

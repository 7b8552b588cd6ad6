' Turns plain-text command lines from older control sources into actions on the running playout.
' These actions are queue operations on the first active station's Qae, selection and navigation
' in the first LogView tile, direct control of numbered media players, and firing or cueing
' favourites. HandleLegacyCommand tests case-insensitive prefixes in a fixed order and returns at
' the first match, and each branch checks state and indexes before it acts. The LOG and DASHBOARD
' branches are reached only when a station with a Qae exists; otherwise control jumps straight to
' the PLAYER and IC parsing, which uses no station. Every return is preceded by
' ___BRDebug.ExitMethod2, which keeps the trace paired with the EnterMethod2 call at the top, and
' any new return path should keep that pairing.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Handles very basic commands that come from older Myriad logs, legacy dashboard, iserver, and myriad2, myriad4 systems
        ''' </summary>
        Friend Function HandleLegacyCommand(ByVal commandLine As String, ByVal commandCaption As String, ByVal reason As String) As PerformResult
            'LOG GO
            'LOG DUMPCURRENT
            'LOG DUMPNEXT
            'LOG DUMPLATER
            'LOG PRECUE
            'PLAYER 1 [COMMAND]
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 38)

            ' Blank or whitespace-only input is rejected before any station, view or player is
            ' looked up. This guarantees that the StartsWith, IndexOf and Substring calls further
            ' down never run on Nothing.
            If String.IsNullOrWhiteSpace(commandLine) Then
                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no commandLine", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 41)
                ' An empty command reports UnknownCommand rather than InvalidParameter, the same
                ' result as a command that matches no prefix at all.
                Return New PerformResult((PerformResult.ResultEnum.UnknownCommand), "No Command")
            End If

            ' Only the first entry yielded by ActiveStations.Values is considered, so with several
            ' stations active the queue commands act on whichever one that enumeration returns
            ' first. FirstOrDefault gives Nothing for an empty collection, and the next check
            ' handles that case.
            Dim StGroup As ActiveStationInfo = My.Application.ActiveStations.Values.FirstOrDefault
            ' With no station or no Qae, every LOG and DASHBOARD branch is skipped, including LOG
            ' ITEM and LOG VIEW. Those commands then fall through to the final UnknownCommand
            ' result rather than a NoTarget, while PLAYER and IC commands still work.
            If StGroup Is Nothing OrElse StGroup.Qae Is Nothing Then
                'no live station found
                GoTo SkipLiveCommands
            Else
                ' This single local serves every branch up to SkipLiveCommands, so each branch
                ' reads ActiveItems and QaeState from the same engine instance.
                Dim Qae As QnxtAudioEngine = StGroup.Qae

                'LOG GO
                If commandLine.StartsWith("LOG GO", StringComparison.InvariantCultureIgnoreCase) Then
                    ' This is a prefix match, so any text after "LOG GO" is ignored. The Boolean
                    ' returned by GoPressed, tagged with the LegacyCommand reason, maps directly
                    ' to Success or Failed.
                    Dim RsltOk As Boolean = Qae.GoPressed(QnxtAudioEngine.QaeGoReasonEnum.LegacyCommand)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 58)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If

                'LOG DUMPCURRENT
                'DASHBOARD DUMPCURRENT
                If commandLine.StartsWith("LOG DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) _
                    OrElse commandLine.StartsWith("DASHBOARD DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) Then

                    ' The three dump branches share one order of guards. A Qae that is not running
                    ' gives NoTarget; an empty queue gives Failed; a position outside 0 to
                    ' ItemsCount - 1 gives Failed; an item with no LogItem or with Reference 0
                    ' gives Failed. Only after all of these does the dump run.
                    If Not Qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "QAE is not running", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 63)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "QAE is not running")
                    End If

                    ' Testing the count first lets an empty queue report "QAE is currently empty"
                    ' instead of the vaguer range message below.
                    If Qae.ActiveItems.ItemsCount <= 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, nothing currently in qae", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 68)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                    End If

                    'current item
                    Dim ItemIndex As Integer = 0
                    ' DUMPCURRENT, DUMPNEXT and DUMPLATER differ only in the queue position they
                    ' target: 0, 1 and 2. The range check keeps QaeItems from being indexed past
                    ' the end of the active items.
                    If Not IsInRange(ItemIndex, 0, Qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no current item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 74)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "not a valid QAE itemIndex")
                    End If

                    ' OrElse short-circuits, so Reference is never read when LogItem is Nothing. A
                    ' Reference of 0 is treated as an item with nothing to dump.
                    If Qae.ActiveItems.QaeItems(ItemIndex).LogItem Is Nothing OrElse Qae.ActiveItems.QaeItems(ItemIndex).LogItem.Reference = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, not a dumpable item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 79)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "item is not Dumpable")
                    End If

                    ' GetAwaiter.GetResult blocks this thread until the asynchronous dump
                    ' completes. It rethrows any exception from the task directly rather than
                    ' wrapped in an AggregateException. The same Standalone dump type and True
                    ' flag are passed in all three dump branches.
                    Dim RsltOk As Boolean = Qae.DumpItemAsync(ItemIndex, QaeBase.DumpTypeEnum.Standalone, True).GetAwaiter.GetResult
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 87)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                End If

                'LOG DUMPNEXT
                'DASHBOARD DUMPNEXT
                If commandLine.StartsWith("LOG DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) _
                    OrElse commandLine.StartsWith("DASHBOARD DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) Then

                    If Not Qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "QAE is not running", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 94)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "QAE is not running")
                    End If

                    If Qae.ActiveItems.ItemsCount <= 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, nothing currently in qae", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 99)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                    End If

                    ' The next item sits at position 1. With ItemsCount 1 the upper bound is 0, so
                    ' 1 exceeds it and the command returns "no next item" without touching
                    ' QaeItems.
                    Dim ItemIndex As Integer = 1
                    If Not IsInRange(ItemIndex, 0, Qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no next item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 105)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "no next item")
                    End If

                    If Qae.ActiveItems.QaeItems(ItemIndex).LogItem Is Nothing OrElse Qae.ActiveItems.QaeItems(ItemIndex).LogItem.Reference = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, not a dumpable item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 110)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "item is not Dumpable")
                    End If

                    Dim RsltOk As Boolean = Qae.DumpItemAsync(ItemIndex, QaeBase.DumpTypeEnum.Standalone, True).GetAwaiter.GetResult
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 118)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                End If

                'LOG DUMPLATER
                'DASHBOARD DUMPLATER
                If commandLine.StartsWith("LOG DUMPLATER", StringComparison.InvariantCultureIgnoreCase) _
                    OrElse commandLine.StartsWith("DASHBOARD DUMPLATER", StringComparison.InvariantCultureIgnoreCase) Then

                    If Not Qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "QAE is not running", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 123)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "QAE is not running")
                    End If

                    If Qae.ActiveItems.ItemsCount <= 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, nothing currently in qae", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 128)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                    End If

                    ' The later item sits at position 2. With ItemsCount 2 the upper bound is 1,
                    ' so the command returns "no later item"; a queue of three items gives an
                    ' upper bound of 2 and goes on to the dumpable check.
                    Dim ItemIndex As Integer = 2
                    If Not IsInRange(ItemIndex, 0, Qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no later item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 134)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "no later item")
                    End If

                    If Qae.ActiveItems.QaeItems(ItemIndex).LogItem Is Nothing OrElse Qae.ActiveItems.QaeItems(ItemIndex).LogItem.Reference = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, not a dumpable item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 139)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "item is not Dumpable")
                    End If

                    Dim RsltOk As Boolean = Qae.DumpItemAsync(ItemIndex, QaeBase.DumpTypeEnum.Standalone, True).GetAwaiter.GetResult
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 147)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                End If

                'LOG PRECUE
                If commandLine.StartsWith("LOG PRECUE", StringComparison.InvariantCultureIgnoreCase) Then
                    ' PRECUE needs only a running Qae. It does not look at the queue count or at
                    ' any item.
                    If Not Qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "QAE is not running", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 152)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "QAE is not running")
                    End If

                    ' RsltOk is fixed at True and nothing from the cue check is read. Success is
                    ' therefore reported whenever CheckEnoughMediaItemsFullyCued returns without
                    ' throwing.
                    Dim RsltOk As Boolean = True
                    Qae.CheckEnoughMediaItemsFullyCued(True)
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 159)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If

                'LOG TOGGLEENDING
                'toggles the event (Song,Liner) currently playing to a (Coda,Ending)
                If commandLine.StartsWith("LOG TOGGLEENDING", StringComparison.InvariantCultureIgnoreCase) Then
                    ' TOGGLEENDING uses the same not-running and empty-queue guards as the dump
                    ' branches, then always targets position 0.
                    If Not Qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "QAE is not running", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 164)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "QAE is not running")
                    End If

                    If Qae.ActiveItems.ItemsCount <= 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, nothing currently in qae", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 169)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "QAE is currently empty")
                    End If

                    'current item
                    'the ENDING is not always the NEXT item, so we check specifically what is on air "NOW"
                    Dim ItemIndex As Integer = 0
                    If Not IsInRange(ItemIndex, 0, Qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no current item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 175)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "no current item")
                    End If

                    ' An item can be toggled only if it has a LogItem and HasChainType is True.
                    ' Any other item returns Failed with "item is not Toggleable" before the
                    ' command is executed.
                    If Qae.ActiveItems.QaeItems(ItemIndex).LogItem Is Nothing OrElse Not Qae.ActiveItems.QaeItems(ItemIndex).HasChainType Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, not a toggleable item", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 180)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "item is not Toggleable")
                    End If

                    ' As with PRECUE, Execute gives back nothing that is checked, so reaching this
                    ' point always yields Success.
                    Dim RsltOk As Boolean = True
                    Qae.ToggleItemChainTypeCommand.Execute(Qae.ActiveItems.QaeItems(ItemIndex))
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 187)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If

                'LOG ITEM [COMMAND]
                'operations on the SELECTED item in the LOG VIEW. The individual commands are mapped from the LOG VIEW of myriad2 and myriad4
                If commandLine.StartsWith("LOG ITEM ", StringComparison.InvariantCultureIgnoreCase) Then
                    ' LOG ITEM and LOG VIEW act on the first LogView tile the application returns,
                    ' not on the Qae. They sit inside the station block, though, so they still
                    ' need a station to be reached. A missing view is reported as UnknownCommand.
                    Dim LogView As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
                    If LogView Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no Log View available", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 193)
                        Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "no Log View available")
                    End If

                    ' LogViewVm is the same reference as LogView, and the branch below uses the
                    ' two names interchangeably.
                    Dim LogViewVm As LogView = LogView

                    Dim SubCmd As LegacyLogItemCommandEnum = LegacyLogItemCommandEnum.Unknown
                    ' The token after "LOG ITEM " is pulled out by ParseLine and parsed
                    ' case-insensitively, so "log item delete" selects Delete. The Boolean
                    ' returned by TryParse is not checked, and the Select acts on whatever value
                    ' SubCmd holds afterwards.
                    System.Enum.TryParse(commandLine.ParseLine("LOG ITEM ".Length, " ", intPos:=0), True, SubCmd)

                    Dim RsltOk As Boolean = False

                    ' There is no Case Else here. A parsed value not listed below leaves RsltOk
                    ' False, so it returns Failed rather than UnknownCommand.
                    Select Case SubCmd
                        Case LegacyLogItemCommandEnum.Preview
                            LogViewVm.PreviewItemCommand.Execute(GaldeLio.MyriadDatabaseCore5.QuickPlayMediaModeEnum.Default) ' currently behaves same as this legacy command, and only applies to the selected item not the item under the playhead
                            RsltOk = True
                        Case LegacyLogItemCommandEnum.Delete
                            ' Delete, ToggleDelete and ToggleEnding all act on the highlighted
                            ' item. The ?. operator yields Nothing when VisibleLogViewItems is
                            ' Nothing, and that Nothing is passed to the command as its parameter.
                            LogView.DeleteItemCommand.Execute(LogViewVm.VisibleLogViewItems?.HighlitItem)
                            RsltOk = True
                        Case LegacyLogItemCommandEnum.ToggleDelete
                            'we can black out all X messages AND insert a MUS for unprocessed X messages
                            LogView.SoftDeleteRestoreItemCommand.Execute(LogViewVm.VisibleLogViewItems?.HighlitItem)
                            RsltOk = True
                        Case LegacyLogItemCommandEnum.ToggleEnding
                            LogView.ToggleItemChainTypeCommand.Execute(LogViewVm.VisibleLogViewItems?.HighlitItem)
                            RsltOk = True
                        Case LegacyLogItemCommandEnum.Unknown
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, unknown LOG ITEM command", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 220)
                            Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "unknown LOG ITEM command:" & commandLine)
                    End Select
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 224)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If

                'LOG VIEW [COMMAND]
                'navigation of the LOG VIEW. The individual commands are mapped from the LOG VIEW of myriad2 and myriad4
                If commandLine.StartsWith("LOG VIEW ", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim LogView As LogView = My.Application.GetFirstViewTileOfType(Of LogView)()
                    If LogView Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, no Log View available", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 232)
                        Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "no Log View available")
                    End If

                    Dim SubCmd As LegacyLogViewCommandEnum = LegacyLogViewCommandEnum.Unknown
                    ' Parsing works as in LOG ITEM: "LOG VIEW pageup" selects PageUp, and the
                    ' TryParse result is likewise unchecked.
                    System.Enum.TryParse(commandLine.ParseLine("LOG VIEW ".Length, " ", intPos:=0), True, SubCmd)

                    Dim RsltOk As Boolean = False

                    ' Again there is no Case Else, so a parsed value outside the seven navigation
                    ' cases and Unknown returns Failed.
                    Select Case SubCmd
                        Case LegacyLogViewCommandEnum.Home
                            ' Home is the only navigation command given a parameter, which marks
                            ' the caller as ExternalCommand. The hour and scroll commands are
                            ' executed with no argument.
                            LogView.JumpToNowCommand.Execute(PlayoutCoreShared.DelegateCommandCallerTypeEnum.ExternalCommand)
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.NextHour
                            LogView.JumpToNextHourStartCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.PrevHour
                            LogView.JumpToPreviousHourStartCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.PageUp
                            LogView.ScrollPageUpCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.PageDown
                            LogView.ScrollPageDownCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.ScrollUp
                            LogView.ScrollItemUpCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.ScrollDown
                            LogView.ScrollItemDownCommand.Execute()
                            RsltOk = True
                        Case LegacyLogViewCommandEnum.Unknown
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, unknown LOG VIEW command", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 270)
                            Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "unknown LOG VIEW command:" & commandLine)
                    End Select
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "result: " & RsltOk.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 274)
                    Return New PerformResult(If(RsltOk, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If

                ' No branch above matched. The local is cleared before execution continues to the
                ' player and favourite commands, which do not use the Qae.
                Qae = Nothing
            End If

SkipLiveCommands:

            ' This branch runs whether or not a station was found. The expected form is "PLAYER
            ' <VERB> <index>[,<arg>]"; for example, "PLAYER PLAY 3" gives params "PLAY 3".
            If commandLine.StartsWith("PLAYER ", StringComparison.InvariantCultureIgnoreCase) Then
                ' params keeps the verb and its options together. The verb tests below run on
                ' params, while the player index comes from the text after the verb.
                Dim params As String = commandLine.Substring(("PLAYER ").Length)
                Dim PlayerIndex As Integer = 0
                Dim optionstring As String = ""

                ' The verb must be followed by a space. For "PLAYER PLAY" no space is found,
                ' IndexOf returns -1, and the command fails with InvalidParameter.
                Dim pos = params.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
                If pos > 0 Then
                    ' Substring(pos) keeps the leading space, so "PLAY 3" yields " 3". Val skips
                    ' that whitespace, so the index still parses as 3.
                    optionstring = params.Substring(pos)
                Else
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, legacy command did not have any parameters", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 291)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "failed, legacy command did not have any parameters")
                End If

                ' With string operands, <= "" holds only for an empty string; Nothing compares as
                ' empty too.
                If optionstring <= "" Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, legacy command did not have a playerIndex", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 297)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "failed, legacy command did not have a playerIndex")
                End If

                Dim parts() As String = optionstring.Split(","c)
                ' Val reads the leading numeric characters of the first comma field. In " 4,FORCE"
                ' the first field " 4" gives 4. A non-numeric field gives 0, which the range check
                ' below rejects, and CInt rounds fractional values.
                PlayerIndex = CInt(Val(parts(0)))

                Dim Mep As GaldeLio.MyriadMediaEngineCore5.MediaEngine = My.Application.MediaEngine
                ' Players are addressed from 1 up to NumberPlayers. The index validated here is
                ' used directly as the key into Players.
                If Not IsInRange(PlayerIndex, 1, Mep.MediaPlayers.NumberPlayers) Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, invalid playerIndex:" & PlayerIndex.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 305)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid playerIndex:" & PlayerIndex.ToString)
                End If

                Dim Player As GaldeLio.MyriadMediaEngineCore5.MediaPlayerBase = Mep.MediaPlayers.Players(PlayerIndex)

                ' CLOSE and EJECT are synonyms. They are tested before the MediaId check, so a
                ' player can be closed even when nothing is loaded. Or evaluates both StartsWith
                ' calls, which have no side effects.
                If params.StartsWith("CLOSE ", StringComparison.InvariantCultureIgnoreCase) _
                    Or params.StartsWith("EJECT ", StringComparison.InvariantCultureIgnoreCase) Then
                    If Player.Close(GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 312)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 316)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Close")
                    End If
                End If

                ' PREVIEWMODE is also handled before the empty-player check. It needs a second
                ' comma field: "PLAYER PREVIEWMODE 4,FORCE" gives parts " 4" and "FORCE". A
                ' missing field returns NoTarget with the usage text.
                If params.StartsWith("PREVIEWMODE ", StringComparison.InvariantCultureIgnoreCase) Then
                    If parts.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, missing parameters", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 321)
                        Return New PerformResult(PerformResult.ResultEnum.NoTarget, "parameters required: (playerIndex,previewMode: REQUEST/FORCE/CLEAR)")
                    End If
                    Dim PreviewMode As PlayerPreviewMode = PlayerPreviewMode.Unknown
                    ' The second field is parsed case-insensitively, and the TryParse Boolean is
                    ' unchecked. A value outside the four cases below leaves the Select without
                    ' returning. Execution then continues to the empty-player check and verb
                    ' tests, none of which match PREVIEWMODE, and ends at UnknownCommand.
                    System.Enum.TryParse(parts(1), True, PreviewMode)
                    'myriad logs unrequested previews with a WARNING message:
                    '16:52:44.6710 == WARNING - player #04 preview was STARTED (so request flag must have been cancelled & is now FALSE)
                    'myriad logs preview failed with a WARNING message:
                    '16:52:42.2780 == WARNING - player #04 preview was STARTED (by itself)
                    Select Case PreviewMode
                        Case PlayerPreviewMode.Unknown
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, couldn't understand previewMode", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 330)
                            Return New PerformResult(PerformResult.ResultEnum.Failed, "could not understand previewMode")
                        ' Clear drops both the request flag and the active preview flag, whatever
                        ' state the player is in.
                        Case PlayerPreviewMode.Clear
                            Player.RequestPreviewMode = False
                            Player.PreviewMode = False
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 337)
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Case PlayerPreviewMode.Request
                            ' The request flag is always set. PreviewMode is set as well only when
                            ' the Status flags include Stopped and the player is not already
                            ' previewing. A stopped player ends with both flags True, while a
                            ' playing player gets only the request flag.
                            Player.RequestPreviewMode = True
                            'so player starts REQUEST and STARTED at the same time
                            If (Player.State.Status And GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.StatusEnum.Stopped) <> 0 And Not Player.PreviewMode Then
                                Player.PreviewMode = True
                            End If
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 347)
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        ' Force sets both flags at once, without looking at player status.
                        Case PlayerPreviewMode.Force
                            Player.RequestPreviewMode = True
                            Player.PreviewMode = True
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 354)
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                    End Select
                End If

                ' Every verb tested from here on needs loaded media, and a MediaId of 0 counts as
                ' empty. An unrecognised verb also reaches this check first, so on an empty player
                ' it returns "player empty" rather than UnknownCommand.
                If Player.MediaId = 0 Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, player empty:" & PlayerIndex.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 362)
                    Return New PerformResult(PerformResult.ResultEnum.Failed, "player empty")
                End If

                ' Each transport verb maps to one player method called with ApplicationCode as the
                ' action source. The method's Boolean becomes Success or Failed.
                If params.StartsWith("PLAY ", StringComparison.InvariantCultureIgnoreCase) Then
                    If Player.Play(GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 368)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 372)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
                    End If
                End If

                ' CUE and RECUE both call ReCue.
                If params.StartsWith("CUE ", StringComparison.InvariantCultureIgnoreCase) _
                    Or params.StartsWith("RECUE ", StringComparison.InvariantCultureIgnoreCase) Then
                    If Player.ReCue(GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 377)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 381)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to ReCue")
                    End If
                End If

                If params.StartsWith("PAUSE ", StringComparison.InvariantCultureIgnoreCase) Then
                    If Player.Pause(GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 387)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 391)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Pause")
                    End If
                End If

                ' TOGGLEPLAYPAUSE calls PlayPause, which switches between the two states.
                If params.StartsWith("TOGGLEPLAYPAUSE ", StringComparison.InvariantCultureIgnoreCase) Then
                    If Player.PlayPause(GaldeLio.MyriadMediaEngineCore5.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.ApplicationCode) Then
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 396)
                        Return New PerformResult(PerformResult.ResultEnum.Success)
                    Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 400)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to PlayPause")
                    End If
                End If

                ' This point is reached when a loaded player was given an unrecognised verb. The
                ' IC test below cannot match a line starting with "PLAYER ", so the result is the
                ' final UnknownCommand.
                Player = Nothing
                Mep = Nothing
            End If

            ' IC and INSTANTCART are synonyms, with the form "IC <PLAY|CUE> <index>". For "IC PLAY
            ' 5", the first space is at 2, params is "PLAY 5", the next space is at 4, subCmd is
            ' Play, optionstring is "5", and FavouriteIndex is 5.
            If commandLine.StartsWith("IC ", StringComparison.InvariantCultureIgnoreCase) _
                OrElse commandLine.StartsWith("INSTANTCART ", StringComparison.InvariantCultureIgnoreCase) Then
                'GET THE FIRST SPACE
                Dim pos As Integer = commandLine.IndexOf(" ", StringComparison.InvariantCultureIgnoreCase)
                ' The prefix match guarantees a first space, so params begins right after "IC " or
                ' "INSTANTCART ".
                Dim params As String = commandLine.Substring(pos + 1)

                pos = params.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
                ' pos <= 0 rejects a missing index, since "IC PLAY" gives -1. It also rejects
                ' params that begin with a space, since "IC  PLAY 5" gives 0.
                If pos <= 0 Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, legacy command did not have any parameters", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 418)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "failed, legacy command did not have any parameters")
                End If
                'PARSE THE LOG ITEM COMMAND
                Dim subCmd As LegacyICCommandEnum = LegacyICCommandEnum.Unknown
                ' The verb is parsed case-insensitively and the TryParse Boolean is ignored. Any
                ' verb other than Play or Cue reaches Case Else, but only after the index checks.
                System.Enum.TryParse(params.Substring(0, pos), True, subCmd)
                'GET THE REST 
                Dim optionstring As String = params.Substring(pos + 1)

                ' Unlike the PLAYER branch, optionstring here starts after the space. A trailing
                ' space, as in "IC PLAY ", therefore leaves it empty and is rejected.
                If optionstring <= "" Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, legacy command did not have a playerIndex", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 428)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "failed, legacy command did not have a favouriteIndex")
                End If

                Dim parts() As String = optionstring.Split(","c)
                Dim FavouriteIndex As Integer = 0

                FavouriteIndex = CInt(Val(parts(0)))

                Dim Fm As FavouritesModel = My.Application.Favourites
                ' This fixed bound of 1 to 400 is checked before the verb is examined. "IC STOP
                ' 999" therefore reports an invalid favouriteIndex rather than an unknown command.
                If Not IsInRange(FavouriteIndex, 1, 400) Then
                    ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, invalid favouriteIndex:" & FavouriteIndex.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 439)
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid favouriteIndex:" & FavouriteIndex.ToString)
                End If

                Select Case subCmd
                    Case LegacyICCommandEnum.Play, LegacyICCommandEnum.Cue
                        FavouriteIndex = CInt(Val(parts(0)))
                        ' The index is read again from the same field, then checked against the
                        ' size of the current set. With 12 favourites, "IC CUE 20" passes the 400
                        ' bound but fails here.
                        If Not IsInRange(FavouriteIndex, 1, Fm.CurrentSet.FavouritesList.Count) Then
                            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, invalid favouriteIndex:" & FavouriteIndex.ToString, "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 451)
                            Return New PerformResult(PerformResult.ResultEnum.InvalidParameter, "invalid playerIndex:" & FavouriteIndex.ToString)
                        End If
                        If subCmd = LegacyICCommandEnum.Play Then
                            ' A non-Nothing return from FireFavouriteByIndex counts as success.
                            If Fm.FireFavouriteByIndex(FavouriteIndex) IsNot Nothing Then
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 457)
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Else
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 461)
                                Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
                            End If

                        Else
                            ' Cue passes True as its second argument, and any non-Nothing return
                            ' counts as success. On failure it reuses the "failed to Play"
                            ' message.
                            If Fm.CueFavouriteByIndex(FavouriteIndex, True) IsNot Nothing Then
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "success", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 466)
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Else
                                ___BRDebug.ExitMethod2(DebugMode.Normal, "failed", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 470)
                                Return New PerformResult(PerformResult.ResultEnum.Failed, "failed to Play")
                            End If
                        End If

                    ' This case covers Unknown and any other verb that parsed, for commands that
                    ' have already passed both index checks.
                    Case Else
                        ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, unknown IC command", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 476)
                        Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "invalid IC command:" & commandLine)

                End Select

            End If

            'unknown command
            ___BRDebug.ExitMethod2(DebugMode.Normal, "failed, unknown command", "HandleLegacyCommand", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\Commands\LegacyCommands.vb", 483)
            ' Execution reaches this point when no prefix matched. That includes LOG and DASHBOARD
            ' commands with no station, unrecognised PLAYER verbs, and PREVIEWMODE values outside
            ' the handled cases.
            Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, "invalid command:" & commandLine)
        End Function

    End Class

End Namespace

' Runs a script of command lines against a Processor one line at a time and reports the outcome as
' a PerformResult. PerformCommandInternal normalises line breaks, drops remark lines, lets a
' Parser resolve #if lines, then for each remaining line splits its comma-separated parameters
' with SplitParameters and GetUntilSectionEnding, runs any bracketed inline commands recursively,
' and sends the line to a Processor handler chosen by the text before the first dot. Parser
' conditions that look like commands come back through ParserGetValueCallbackHandler, which also
' recurses into PerformCommandInternal. Nested runs pass setFinalResult False, so the end of a
' nested run leaves Result and Status alone.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayout5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Commands

Namespace Commands
Friend Class Executioner
    Inherits ExecutionerBase

    ''' <summary>
    ''' Holds the concrete Processor whose Handle...Command methods each dispatched line calls; the
    ''' base-typed Processor property reads and writes it.
    ''' </summary>
    Private _Processor As Processor
    Public Overrides Property Processor As ProcessorBase
        Get
            Return _Processor
        End Get
        Set(value As ProcessorBase)
            ' A new value is stored only when no processor is held yet or the incoming one differs
            ' by Equals; the ProcessorBase value is converted to Processor when stored.
            If _Processor Is Nothing OrElse Not _Processor.Equals(value) Then
                _Processor = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Being private, this stops callers from creating an Executioner without a Processor, which
    ''' PerformCommandInternal uses for every dispatched line.
    ''' </summary>
    Private Sub New()
        'no blank initialization
    End Sub

    Public Sub New(processor As Processor)
        ' Assigning through the property applies the same storing rule as any later assignment.
        Me.Processor = processor
    End Sub

    ''' <summary>
    ''' Runs one script and returns the result of the last line that ran. Inline and parser commands
    ''' call it again with setFinalResult False, so only a call passing True stores its final result
    ''' in Result and marks Status Complete. StopOnFail and IgnoreFails lines in the Commands area
    ''' decide whether a Failed or EngineError result halts the rest of the script.
    ''' </summary>
    Public Overrides Function PerformCommandInternal(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As PerformResult
        ' The reason keeps its own quotes, so source Inline with reference 0 gives 'Inline:0'; it
        ' is passed unchanged to every handler and to the metrics.
        Dim reason = $"'{source}:{sourceReference}'"
        ___BRDebug.EnterMethod2(DebugMode.Normal, $"Perform Command '{commandCaption}' due to '{reason}'")

        Status = ExecutionerBase.StatusEnum.Executing
        ' Kept so the returned result reports the script as given, before line-break normalising,
        ' remark removal and #if handling change the text.
        Dim origCommandText = commandText
        ' Whitespace-only input returns CommandEmpty at once, without running the Parser or any
        ' handler.
        If String.IsNullOrWhiteSpace(commandText) Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Command is empty")
            Dim r As New PerformResult(PerformResult.ResultEnum.CommandEmpty) With {.CommandText = origCommandText}
            Result = r
            Status = ExecutionerBase.StatusEnum.Complete
            Return Result
        End If
        ''make sure the original command text only has /r characters not /r/n
        commandText = commandText.Replace(vbNewLine, vbCr)
        'ie covers this /n
        commandText = commandText.Replace(vbLf, vbCr)

        Dim r0 As PerformResult
        Dim stopOnFail As Boolean

        ''remove remarks
        stopOnFail = True 'default behaviour, ie StopOnFail

        ' CRLF was turned into CR before lone LF was, so a CRLF ending yields one break rather
        ' than two; the split gives one entry per line, empty lines included.
        Dim commandLines = commandText.Split(vbCr).ToList
        ' Only lines that begin, with no leading space, with REMARK (which also matches longer
        ' words starting with it) or with REM and a space are dropped, in any letter case.
        commandLines.RemoveAll(Function(c) c.StartsWith("REMARK", StringComparison.InvariantCultureIgnoreCase) OrElse c.StartsWith("REM ", StringComparison.InvariantCultureIgnoreCase))

        Dim hasLineIfStatement As Boolean = False
        Dim hasInlineCommand As Boolean = False

        ' The Parser runs only when some line starts with #if; its Result replaces the whole line
        ' list, so later steps see only the lines the conditions keep.
        If commandLines.Where(Function(l) l.StartsWith("#if", StringComparison.InvariantCultureIgnoreCase)).Any Then
            hasLineIfStatement = True
            ''
            ''handle if lines
            ''
            Try
                Dim p As New Parser
                ' Conditions containing "(" are evaluated as commands through this callback, which
                ' can recurse into this method.
                p.GetValueCallback = AddressOf ParserGetValueCallbackHandler
                ' A false return or any exception from the Parser ends the run with InvalidIf,
                ' carrying the Parser's error text or the exception message, before any line runs.
                If p.Parse(commandLines) = True Then
                    commandLines = p.Result
                Else
                    ___BRDebug.ExitMethod2(DebugMode.Normal, $"InvalidIf {p.LastError}")
                    Dim r As New PerformResult(PerformResult.ResultEnum.InvalidIf, p.LastError) With {.CommandText = origCommandText}
                    Result = r
                    Status = ExecutionerBase.StatusEnum.Complete
                    Return Result
                End If
            Catch ex As Exception
                Dim r As New PerformResult(PerformResult.ResultEnum.InvalidIf, ex.Message) With {.CommandText = origCommandText}
                Result = r
                Status = ExecutionerBase.StatusEnum.Complete
                Return Result
            End Try
        End If

        ''
        ''handle commands
        ''
        For index = 0 To commandLines.Count - 1
            ' The index feeds the 1-based line number in the metrics, counted after remarks and
            ' #if handling removed lines.
            Dim commandLine = commandLines(index)
            ' Empty entries, such as those left by blank lines, are skipped, but a line of spaces
            ' is still dispatched.
            If commandLine > "" Then

                ___BRDebug.Append($"commandLine:{commandLine}", DebugMode.Normal, DebugIndent.None)

                ''
                '' find and execute inline commands ie: 
                '' 'channel.listnames(test [numbers.l])'

                Dim inlineParameters() As String = Nothing
                ' Parameters start after the first "(" anywhere in the line; a "(" at position 0,
                ' or none at all, leaves the line with an empty parameter array.
                Dim iParameters As Integer = commandLine.IndexOf("(")
                Dim origInlineParameters As String
                If iParameters > 0 Then
                    origInlineParameters = commandLine.Substring(iParameters + 1).Trim
                    ' Only one trailing ")" is removed, after trimming. Example:
                    ' "channel.listnames(test [numbers.l])" gives "test [numbers.l]", which splits
                    ' into a single parameter.
                    If origInlineParameters.EndsWith(")") Then origInlineParameters = origInlineParameters.Substring(0, origInlineParameters.Length - 1)
                    inlineParameters = SplitParameters(origInlineParameters)
                End If
                If inlineParameters IsNot Nothing Then
                    For pi = 0 To inlineParameters.Count - 1
                        Dim p = inlineParameters(pi)
                        ' A parameter loses its quotes only when they are its first and last
                        ' characters, so a value with a space before the opening quote keeps them.
                        If p.Length >= 2 And p.StartsWith("""") And p.EndsWith("""") Then
                            p = p.Substring(1, p.Length - 2)
                        End If
                        inlineParameters(pi) = p
                    Next
                End If

                If inlineParameters Is Nothing Then inlineParameters = New String() {}

                ''handle inline commands - ie, things wrapped in square brackets []
                For iparam = 0 To inlineParameters.Length - 1
                    ' rescan repeats the scan of one parameter after a bracket section was
                    ' replaced, so the next section in it, or one produced by the replacement, is
                    ' handled in turn.
                    Dim rescan As Boolean
                    Do
                        rescan = False
                        Dim parameter = inlineParameters(iparam)
                        Dim iStartSection = parameter.IndexOf("[", StringComparison.InvariantCultureIgnoreCase)
                        If iStartSection >= 0 Then
                            hasInlineCommand = True
                            Dim istart = iStartSection
                            ' The first section is taken with any nested brackets; in "test
                            ' [numbers.l]" origSection is "[numbers.l]" and innerCommand becomes
                            ' "numbers.l".
                            Dim origSection = GetUntilSectionEnding(parameter, "["c, "]"c, istart, 0)
                            Dim innerCommand = origSection.Substring(1)
                            ' An unterminated section runs to the end of the parameter and has no
                            ' closing bracket to strip.
                            If innerCommand.EndsWith("]", StringComparison.InvariantCultureIgnoreCase) Then
                                innerCommand = innerCommand.Substring(0, innerCommand.Length - 1)
                            End If
                            If innerCommand > "" Then
                                ''process as inline command, then look for further sections in the same parameter
                                Try
                                    ' The inner text runs as a complete script with setFinalResult
                                    ' False, so it can have its own parameters and brackets
                                    ' without overwriting this run's final Result.
                                    Dim r1 = PerformCommandInternal(innerCommand, "", ProcessorBase.CommandSourceEnum.Inline, 0, False)
                                    If r1.Result = PerformResult.ResultEnum.Ok Then
                                        ''get return parameters
                                        If Not String.IsNullOrWhiteSpace(r1.ReturnValue) Then
                                            ' Every occurrence of the section in the parameter is
                                            ' replaced, and rescan is set only if the text
                                            ' changed; a non-Ok result, an empty return value or
                                            ' an exception leaves the section as written and ends
                                            ' the scan of this parameter.
                                            inlineParameters(iparam) = inlineParameters(iparam).Replace(origSection, r1.ReturnValue)
                                            rescan = (inlineParameters(iparam) <> parameter)
                                        End If
                                    End If
                                Catch ex As Exception
                                    'do nothing 
                                End Try
                            Else
                                ' An empty pair "[]" is removed from the parameter, and scanning
                                ' of that parameter stops there.
                                inlineParameters(iparam) = inlineParameters(iparam).Replace(origSection, innerCommand)
                            End If
                        End If
                    Loop While rescan
                Next

                ' The area is the text before the first dot and the verb the text between that dot
                ' and the "(". Example: in "channel.listnames(test [numbers.l])" the "(" sits at
                ' 17, so the verb is Substring(8, 9), "listnames"; with no dot the verb stays
                ' empty.
                Dim area As String = commandLine.Split(".", 2, StringSplitOptions.None)(0)
                Dim verb As String = ""
                If commandLine.Length > area.Length Then
                    ' When the "(" lies inside the area text or is absent, the verb is everything
                    ' after the first dot.
                    If iParameters > area.Length Then
                        verb = commandLine.Substring(area.Length + 1, iParameters - (area.Length + 1))
                    Else
                        verb = commandLine.Substring(area.Length + 1)
                    End If
                End If

                r0 = Nothing
                Dim processArea As AreaEnum = Nothing
                ' Area parsing ignores case; when it fails, processArea holds the enum's zero
                ' value, so a line reaches the legacy handler under Case Else only if that value
                ' matches none of the listed areas.
                System.Enum.TryParse(area, True, processArea)

                ' hasInlineCommand is set once per run and not cleared, so after a bracket section
                ' was seen every later line of the run reports it too.
                Dim metricEventProperties = Common5.Metrics.GetPropertiesFromPairsArray("verb", verb, "reason", reason)
                metricEventProperties("commandHasIfStatement") = hasLineIfStatement.ToString()
                metricEventProperties("commandHasInlineCommand") = hasInlineCommand.ToString()

                Dim metricEventMeasurements = New Dictionary(Of String, Double)()
                metricEventMeasurements("commandLineNumber") = index + 1
                metricEventMeasurements("commandLineCount") = commandLines.Count
                ' A handler that throws fails its line, as a handler's own failure does.
                Try
                ' A caught exception becomes a Failed result, so it follows the same stopOnFail
                ' rule as a handler's own failure.
                Select Case processArea
                    Case AreaEnum.Commands
                        ''are we going to break on error
                        Select Case verb.ToLower
                            ' The flag changes before HandleCommandsCommand runs and holds for the
                            ' following lines of this call only; a nested run starts again with
                            ' StopOnFail.
                            Case "StopOnFail".ToLower() : stopOnFail = True
                            Case "IgnoreFails".ToLower() : stopOnFail = False
                        End Select
                        _Processor.MetricsWatcher.TrackEvent("HandleCommandsCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleCommandsCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.External
                        _Processor.MetricsWatcher.TrackEvent("HandleExternalCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleExternalCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.Remote
                        _Processor.MetricsWatcher.TrackEvent("HandleRemoteCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleRemoteCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.System
                        _Processor.MetricsWatcher.TrackEvent("HandleSystemCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleSystemCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.Number
                        _Processor.MetricsWatcher.TrackEvent("HandleNumberCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleNumberCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.Favourite
                        _Processor.MetricsWatcher.TrackEvent("HandleFavouritesCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleFavouritesCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.Station
                        _Processor.MetricsWatcher.TrackEvent("HandleStationCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleStationCommand(verb, inlineParameters, commandCaption, reason)

                    Case AreaEnum.Media
                        _Processor.MetricsWatcher.TrackEvent("HandleMediaCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleMediaCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.Log
                        _Processor.MetricsWatcher.TrackEvent("HandleLogCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleLogCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.LogView
                        _Processor.MetricsWatcher.TrackEvent("HandleLogViewCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleLogViewCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.SegEdView
                        _Processor.MetricsWatcher.TrackEvent("HandleSegEditViewCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleSegEditViewCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.MediaItemInfoView
                        _Processor.MetricsWatcher.TrackEvent("HandleMediaItemInfoViewCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleMediaItemInfoViewCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.Qae
                        _Processor.MetricsWatcher.TrackEvent("HandleQaeCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleQaeCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.Players
                        ' Players, Recorders and Hardware lines need the application's MediaEngine
                        ' or HardwareManager; without it they give EngineError and no metric event
                        ' is tracked.
                        If My.Application?.MediaEngine Is Nothing Then
                            r0 = New PerformResult(PerformResult.ResultEnum.EngineError, "No MediaEngine available")
                        Else
                            _Processor.MetricsWatcher.TrackEvent("HandlePlayersCommand", metricEventProperties, metricEventMeasurements)
                            r0 = _Processor.HandlePlayersCommand(verb, inlineParameters, commandCaption, reason)
                        End If
                    Case AreaEnum.Recorders
                        If My.Application?.MediaEngine Is Nothing Then
                            r0 = New PerformResult(PerformResult.ResultEnum.EngineError, "No MediaEngine available")
                        Else
                            _Processor.MetricsWatcher.TrackEvent("HandleRecorderCommand", metricEventProperties, metricEventMeasurements)
                            r0 = _Processor.HandleRecorderCommand(verb, inlineParameters, commandCaption, reason)
                        End If
                    Case AreaEnum.Hardware
                        If My.Application?.HardwareManager Is Nothing Then
                            r0 = New PerformResult(PerformResult.ResultEnum.EngineError, "No Hardware Manager available")
                        Else
                            _Processor.MetricsWatcher.TrackEvent("HandleHardwareCommand", metricEventProperties, metricEventMeasurements)
                            r0 = _Processor.HandleHardwareCommand(verb, inlineParameters, commandCaption, reason)
                        End If
                    Case AreaEnum.OnAir
                        _Processor.MetricsWatcher.TrackEvent("HandleOnAirCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleOnAirCommand(verb, inlineParameters, commandCaption, reason)
                    Case AreaEnum.Splits
                        _Processor.MetricsWatcher.TrackEvent("HandleSplitsCommand", metricEventProperties, metricEventMeasurements)
                        r0 = _Processor.HandleSplitsCommand(verb, inlineParameters, commandCaption, reason)

                    Case Else
                        ''Legacy one-liner
                        _Processor.MetricsWatcher.TrackEvent("HandleLegacyCommand", metricEventProperties, metricEventMeasurements)
                        ' The legacy handler gets the whole line rather than the split verb and
                        ' parameters.
                        r0 = _Processor.HandleLegacyCommand(commandLine, commandCaption, reason)
                End Select
                Catch ex As Exception
                    r0 = New PerformResult(PerformResult.ResultEnum.Failed, ex.Message)
                End Try

                ' Ok moves on; Failed and EngineError stop only under StopOnFail; Exit and any
                ' other result stop the loop, so the last line run supplies the returned result.
                Select Case r0.Result
                    Case PerformResult.ResultEnum.EngineError, PerformResult.ResultEnum.Failed
                        If stopOnFail = True Then Exit For
                    Case PerformResult.ResultEnum.Exit
                        Exit For
                    Case PerformResult.ResultEnum.Ok
                        ''carry on with the next line
                    Case Else
                        Exit For
                End Select

            End If
        Next

        ' Remarks and false #if sections can leave no line to run: the script was empty.
        If r0 Is Nothing Then r0 = New PerformResult(PerformResult.ResultEnum.CommandEmpty)
        ' CommandText is set to this call's original text, so a nested result reports its own
        ' inner script.
        r0.CommandText = origCommandText
        If setFinalResult Then
            Result = r0
            Status = ExecutionerBase.StatusEnum.Complete
        End If
        ___BRDebug.ExitMethod2(DebugMode.Normal, r0.Result.ToString)
        Return r0

    End Function

    ''' <summary>
    ''' splits parameters that are delimited with commas, handling quotes and square brackets
    ''' </summary>
    ''' <param name="commandLine"></param>
    ''' <returns></returns>
    Private Function SplitParameters(commandLine As String) As String()
        ' Nothing gives Nothing, while an empty string gives an empty array because no character
        ' is read.
        If commandLine Is Nothing Then Return Nothing

        Dim ret As New List(Of String)
        Dim currentValue As String = Nothing
        Dim i As Integer = 0
        While i < commandLine.Length
            Dim ch = commandLine(i)
            Select Case ch
                ' Quoted and bracketed sections are copied whole, delimiters included, so commas
                ' inside them do not split a parameter.
                Case """"c
                    ''start of quote
                    Dim value = GetUntilSectionEnding(commandLine, """"c, """"c, i, 0)
                    currentValue = currentValue & value
                Case "["c
                    ''start of square brackets
                    Dim value = GetUntilSectionEnding(commandLine, "["c, "]"c, i, 0)
                    currentValue = currentValue & value
                Case ","c
                    ''new parameter
                    If currentValue IsNot Nothing Then
                        ret.Add(currentValue)
                    End If
                    currentValue = ""
                    i += 1
                Case Else
                    ''any other character
                    currentValue = currentValue & ch
                    i += 1
            End Select
        End While
        If currentValue IsNot Nothing Then ret.Add(currentValue)
        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' Gets from the current position, including all characters of the specified section and all sub sections, until the closing of the current section, or end of the string
    ''' </summary>
    ''' <param name="commandLine">The full string</param>
    ''' <param name="sectionStartChar">The start of the section - for nested sections this will be passed again</param>
    ''' <param name="sectionEndChar">The end of the section - when this is reached, we are done parsing</param>
    ''' <param name="currentPosition">Reference to a variable used for position in the commandLine - starting at the point that the sectionStartChar was encountered</param>
    ''' <param name="iterationCount">Number to be incremented for each iteration - may not be required</param>
    ''' <returns>The string within the section</returns>
    Private Function GetUntilSectionEnding(commandLine As String, sectionStartChar As Char, sectionEndChar As Char, ByRef currentPosition As Integer, iterationCount As Integer) As String
        ' currentPosition must point at the opening character, which is read without a bounds
        ' check; on return it sits just past the closing character, or at the end of the string
        ' when none is found.
        If commandLine Is Nothing Then Return Nothing

        Dim ret As String = ""
        ''starting with section char
        ret = commandLine(currentPosition)
        currentPosition += 1
        ''
        While currentPosition < commandLine.Length
            Dim ch = commandLine(currentPosition)
            ' The end character is tested first, so when start and end are the same, as with
            ' quotes, nothing nests.
            Select Case ch
                Case sectionEndChar
                    ret = ret & ch
                    currentPosition += 1
                    Exit While
                Case sectionStartChar
                    ' A nested opening character recurses and appends the whole inner section, so
                    ' "[a[b]c]d" read from 0 returns "[a[b]c]" and leaves the position at 7.
                    Dim sub1 = GetUntilSectionEnding(commandLine, sectionStartChar, sectionEndChar, currentPosition, iterationCount + 1)
                    ret = ret & sub1
                Case Else
                    ''add the character and step the position
                    ret = ret & ch
                    currentPosition += 1
            End Select
        End While
        Return ret
    End Function

    ''' <summary>
    ''' Items containing "(" are run as commands with source Parser and their return value is handed
    ''' back, with an Exit result also setting Cancel on the event arguments; any other item is
    ''' returned unchanged.
    ''' </summary>
    Private Function ParserGetValueCallbackHandler(item As String, e As System.ComponentModel.CancelEventArgs) As Object

        ''if string looks like a command rather than a condition, then try and process it as a command
        If item.Contains("(") Then
            Dim r1 = PerformCommandInternal(item, "", ProcessorBase.CommandSourceEnum.Parser, 0, False)
            If r1.Result = PerformResult.ResultEnum.Exit Then e.Cancel = True
            Return r1.ReturnValue
        End If

        Return item
    End Function
End Class
End Namespace

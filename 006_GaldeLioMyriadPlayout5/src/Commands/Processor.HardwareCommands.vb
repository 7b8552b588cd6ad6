' Handles the hardware-line commands of the command processor. HandleHardwareCommand turns a verb
' into a hardware command type, checks the text parameters and passes reads and writes of one
' device line to the application's HardwareManager. Each outcome comes back wrapped in a
' PerformResult. GetValidHWLineStatesString builds the list of accepted line states, which appears
' both in the error text for a bad state and in the parameter help that GetAllHardwareCommands
' gives for the two verbs.
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports GaldeLio.MyriadPlayoutCore5.Hardware

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

        Friend Function HandleHardwareCommand(objectVerb As String, parametersArray As String(), commandCaption As String,
                                        reason As String) As PerformResult

            ___BRDebug.EnterMethod()
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod("failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
            End If

            Dim cmd As HardwareCommandTypeEnum = HardwareCommandTypeEnum.Unknown
            ' Parsing ignores case, so "writeline" selects WriteLine. The Boolean result is
            ' discarded, so the Select below routes only on the value cmd holds after the call.
            [Enum].TryParse(Of HardwareCommandTypeEnum)(objectVerb, True, cmd)

            Dim hwMgr As HardwareManager = My.Application.HardwareManager

            Select Case cmd
                Case HardwareCommandTypeEnum.WriteLine

                    ' A missing array and an array with fewer than three entries are treated the
                    ' same. Extra entries beyond the third are ignored.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.FailNoParameters,
                                                 "No parameters, require (deviceNumber,lineNumber,lineState)")
                    End If

                    Dim lineAddress As New HardwareManagerBase.LineAddress(Val(parametersArray(0)), Val(parametersArray(1)))
                    Dim lineState As HardwareLineStateEnum = HardwareLineStateEnum.UNKNOWN
                    ' The three checks reject, in turn, text that does not parse, numeric text
                    ' such as "99" that parses to a value the enum does not define, and an
                    ' explicit UNKNOWN. All three return FailNoParameters, listing the allowed
                    ' states.
                    If [Enum].TryParse(Of HardwareLineStateEnum)(parametersArray(2), True, lineState) = False OrElse
                       Not [Enum].IsDefined(GetType(HardwareLineStateEnum), lineState) OrElse
                       lineState = HardwareLineStateEnum.UNKNOWN Then
                        ___BRDebug.ExitMethod($"failed, invalid state: {parametersArray(2)}")
                        Return New PerformResult(PerformResult.ResultEnum.FailNoParameters,
                                                 $"Invalid lineState,valid values are : {GetValidHWLineStatesString()}")
                    End If

                    ' The reason is passed on with a "Cmd:" prefix. The Boolean from
                    ' SetHardwareLine decides between OK and Failed.
                    Dim b As Boolean = hwMgr.SetHardwareLine(lineAddress, lineState, TimeSpan.FromSeconds(1),
                                                             $"Cmd:{reason}")

                    ___BRDebug.ExitMethod($"result: {b.ToString}")
                    Return New PerformResult(If(b, PerformResult.ResultEnum.OK, PerformResult.ResultEnum.Failed))

                Case HardwareCommandTypeEnum.ReadLine
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.FailNoParameters,
                                                 "No parameters, require (deviceNumber,lineNumber)")
                    End If

                    Dim lineAddress As New HardwareManagerBase.LineAddress(Val(parametersArray(0)), Val(parametersArray(1)))
                    Dim lineState As HardwareLineStateEnum = hwMgr.GetHardwareLineState(lineAddress)

                    ___BRDebug.ExitMethod($"result: {lineState.ToString}")

                    ' A read that yields UNKNOWN is reported as Failed. In both cases the state's
                    ' name is returned as the result value.
                    Return New PerformResult(If(lineState <> HardwareLineStateEnum.UNKNOWN, PerformResult.ResultEnum.OK, PerformResult.ResultEnum.Failed),
                                    "", lineState.ToString)

                Case Else
                    ___BRDebug.ExitMethod("failed, unknown command")
                    Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, $"invalid verb:{objectVerb}")
            End Select
        End Function

        ''' <summary>
        ''' Lists every state except UNKNOWN in declaration order, joined by "/". For members A, B
        ''' and UNKNOWN it returns "A/B".
        ''' </summary>
        Private Shared Function GetValidHWLineStatesString() As String
            Dim stateList As List(Of HardwareLineStateEnum) =
                    CType([Enum].GetValues(GetType(HardwareLineStateEnum)), IEnumerable) _
                   .Cast(Of HardwareLineStateEnum).Select(Function(x) x).Where(Function(y) y <> HardwareLineStateEnum.UNKNOWN).ToList
            Dim stateStrings As List(Of String) = stateList.Select(Function(x) x.ToString).ToList
            Return String.Join("/", stateStrings)
        End Function

        ''' <summary>
        ''' Builds the help entries for the HardwareLines area. The state list is computed once and
        ''' shared by both entries, so it matches the values HandleHardwareCommand accepts.
        ''' </summary>
        Private Shared Function GetAllHardwareCommands() As List(Of CommandDetailsStructure)
            Dim commands As New List(Of CommandDetailsStructure)

            Dim stateStrings As String = GetValidHWLineStatesString()

            commands.Add(New CommandDetailsStructure With {.Area = AreaEnum.HardwareLines,
                                       .Verb = "WriteLine",
                                       .Description = "Sets the specified Line",
                                       .Parameters = $"deviceNumber,lineNumber,{stateStrings}",
                                       .Notes = ""})

            commands.Add(New CommandDetailsStructure With {.Area = AreaEnum.HardwareLines,
                                       .Verb = "ReadLine",
                                       .Description = "Gets the state of the specified line ",
                                       .Parameters = $"deviceNumber,lineNumber",
                                       .Notes = $"the return value will be 'invalid' or one of: {stateStrings}"})

            Return commands
        End Function

    End Class
End Namespace

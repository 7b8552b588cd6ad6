' Handles the processor's built-in "Commands" verbs and describes them for help listings.
' HandleCommandsCommand parses the verb case-insensitively and dispatches in two stages: verbs
' that need no parameters return at once, and the rest must pass a parameter check first. Wait is
' the only verb that needs a parameter, and it blocks the calling thread. GetAllCommandsCommands
' returns descriptive records for the same verbs.
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.GeneralExtensions
Imports GaldeLio.Common5.SerialPortV1
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports DevComponents.WPF.Core.Extensions
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IO.Ports
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.HardwareServiceCore5

Namespace Commands
Partial Public Class Processor
  Inherits ProcessorBase

  Private _UDPClient As UdpClient
  Private _UDPCancellationTokenSource As CancellationTokenSource

  Friend Function HandleCommandsCommand(objectVerb As String, parametersArray As String(), commandCaption As String, reason As String) As PerformResult

    If String.IsNullOrWhiteSpace(objectVerb) Then
      Return New PerformResult(PerformResult.ResultEnum.ReturnedFail, "No Verb")
    End If

    Dim commandCommandType As CommandsCommandTypeEnum = CommandsCommandTypeEnum.Unknown
    ' The result of TryParse is ignored, so an unrecognised verb is not rejected here; it drops
    ' through to the Case Else "invalid verb" result in the second Select.
    [Enum].TryParse(objectVerb, True, commandCommandType)

    Select Case commandCommandType
      Case CommandsCommandTypeEnum.GetList
        Return New PerformResult(PerformResult.ResultEnum.ReturnedSuccess, "", GetAllCommands())
      ' StopOnFail and IgnoreFails only report success here; nothing in this method changes
      ' processor state for them.
      Case CommandsCommandTypeEnum.StopOnFail
        Return New PerformResult(PerformResult.ResultEnum.ReturnedSuccess)
      Case CommandsCommandTypeEnum.IgnoreFails
        Return New PerformResult(PerformResult.ResultEnum.ReturnedSuccess)
      ' Return and Exit behave the same: the first parameter, if any, becomes the result value and
      ' any further parameters are ignored. ReturnedExit is how the sequence is told to stop.
      Case CommandsCommandTypeEnum.Return, CommandsCommandTypeEnum.Exit
        Dim returnvalue As Object = Nothing
        If parametersArray.Count > 0 Then
          returnvalue = parametersArray(0)
        End If
        Return New PerformResult(PerformResult.ResultEnum.ReturnedExit, "", returnvalue)
    End Select

    ' Only verbs not handled by the first Select reach this check, so a missing parameter fails
    ' just for Wait or an unknown verb.
    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
      Return New PerformResult(PerformResult.ResultEnum.ReturnedParameterFail, "No parameters")
    End If

    Select Case commandCommandType
      Case CommandsCommandTypeEnum.Wait
        ' Val reads the leading numeric part with '.' as the decimal point and gives 0 for text it
        ' cannot read, which the check below then rejects. For example, "1.250" becomes 1.25
        ' seconds and then 1250 ms.
        Dim waitFor As Double = Val(parametersArray(0))

        If waitFor <= 0 Then
          Return New PerformResult(PerformResult.ResultEnum.UnknownFail, "invalid number of seconds, must be more than zero: " & parametersArray(0))
        End If

        Try
          Dim sw As Stopwatch = Stopwatch.StartNew
          ' CInt rounds to whole milliseconds. A very large value overflows the conversion, and
          ' the Catch below returns that as an UnknownFail instead of throwing.
          Thread.Sleep(CInt(waitFor * 1000))
          sw.Stop()
          ' The measured time is reported alongside the requested time because Sleep can overrun
          ' the requested delay.
          Return New PerformResult(PerformResult.ResultEnum.ReturnedSuccess, $"waited for {waitFor} seconds (Actual wait was {sw.ElapsedMilliseconds}ms)")
        Catch ex As Exception
          Return New PerformResult(PerformResult.ResultEnum.UnknownFail, ex.Message)
        End Try

      Case Else
        Return New PerformResult(PerformResult.ResultEnum.ReturnedVerbFail, "invalid verb:" & objectVerb)
    End Select

  End Function

  ''' <summary>
  ''' Builds a new list on each call. Each verb handled above gets one record with its parameter
  ''' hint and notes for help output. Parentheses in a Parameters value mark the parameter as
  ''' optional.
  ''' </summary>
  Private Shared Function GetAllCommandsCommands() As List(Of CommandDetailsStructure)
    Return New List(Of CommandDetailsStructure) From {
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "GetList",
          .Description = "Returns a list of all available commands as an object",
          .Parameters = "",
          .Notes = "For a human readable(ish) version, use '?' or 'help'"
      },
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "Wait",
          .Description = "Waits for a specified number of seconds",
          .Parameters = "numberOfSeconds",
          .Notes = "Can be a whole or part of a second e.g. Commands.Wait(5) or Commands.Wait(1.250)"
      },
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "IgnoreFails",
          .Description = "Configures the command Processor to ignore any failures for the remainder of the current command sequence",
          .Parameters = "",
          .Notes = "By default the Command Processor will stop processing any further commands if any command fails."
      },
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "StopOnFail",
          .Description = "Configures the command Processor to stop and report any failures",
          .Parameters = "",
          .Notes = "By default the Command Processor will stop processing any further commands if any command fails."
      },
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "Return",
          .Description = "Immediately finishes the current Command sequence with no further commands",
          .Parameters = "(returnValue)",
          .Notes = "This is useful in an IF block to exit if no further commands should be executed. The returnValue is optional and will be returned by the command so can be compared by more complicated IF statements"
      },
      New CommandDetailsStructure With {
          .Area = AreaEnum.Commands,
          .Verb = "Exit",
          .Description = $"This is the same as {NameOf(AreaEnum.Commands)}.{NameOf(CommandsCommandTypeEnum.Return)}",
          .Parameters = "",
          .Notes = ""
      }
}
  End Function

End Class
End Namespace

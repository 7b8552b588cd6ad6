' Carries out the system-level verbs of the command processor and lists them for lookup.
' HandleSystemCommand turns a verb string into a SystemCommandTypeEnum value and runs one branch.
' Each branch returns a PerformResult holding a result code, a message and, for queries, a value.
' The two message verbs reach the UI through DispatchService, and the rest read the machine name
' or the system clock. GetAllSystemCommands holds a catalogue whose Verb strings match the enum
' names handled here, so a new verb needs both an enum case and a catalogue entry.
Imports System.Windows
Imports GaldeLio.MyriadPlayoutCore5.Commands
Imports Newtonsoft.Json
Imports GaldeLio.Common5

Namespace Commands

  Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Runs one system command and always returns a PerformResult rather than throwing for bad
    ''' input. A blank verb gives NoVerb, a verb with no matching case gives BadVerb, and a missing
    ''' message text gives TooFewParameters. commandCaption and reason are accepted but not read in
    ''' this method.
    ''' </summary>
    Friend Function HandleSystemCommand(objectVerb As String, parametersArray() As String, commandCaption As String, reason As String) As PerformResult
      Const methodName As String = "HandleSystemCommand"

      ' Checked before parsing so that null, empty or all-space verbs report NoVerb instead of
      ' falling through to BadVerb.
      If String.IsNullOrWhiteSpace(objectVerb) Then
        quickDebug(methodName, "failed, no Verb")
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, "No Verb")
      End If

      Dim commandTypeEnum As SystemCommandTypeEnum = SystemCommandTypeEnum.Unknown

      ' The parse ignores case, so "getcurrenthour" selects GetCurrentHour. The Boolean result is
      ' discarded, and a verb that selects none of the cases below reaches the BadVerb return at
      ' the end.
      [Enum].TryParse(objectVerb, True, commandTypeEnum)

      Dim rg As Application = My.Application


      Select Case commandTypeEnum

        Case SystemCommandTypeEnum.ShowMessage
          ' Only the first parameter is used; any extra parameters are ignored.
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            quickDebug(methodName, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.TooFewParameters, "No parameters, require (messageText)")
          End If
          Dim textToShow As String = parametersArray(0)
          ' InvokeAsync queues the box on the UI thread and does not wait, so Success is returned
          ' at once, before the user has closed the message.
          DispatchService.InvokeAsync(Sub()
                                        Windows.MessageBox.Show(Application.Current.MainWindow, textToShow, GetApplicationTitle(), MessageBoxButton.OK)
                                      End Sub)
          quickDebug(methodName, "showing " & textToShow)
          Return New PerformResult(PerformResult.ResultEnum.Success)


        Case SystemCommandTypeEnum.ShowMessageYesNo
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            quickDebug(methodName, "failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.TooFewParameters, "No parameters, require (messageText)")
          End If
          Dim textToShow As String = parametersArray(0)

          ' Declared outside the lambda so the value the lambda assigns can be read after Invoke
          ' returns.
          Dim messageBoxResult As MessageBoxResult
          Try
            ' Invoke is synchronous, so this command thread blocks until the user clicks Yes or
            ' No. That wait is what lets the answer decide the result.
            DispatchService.Invoke(Sub()
                                     messageBoxResult = Windows.MessageBox.Show(Application.Current.MainWindow, textToShow, "title", MessageBoxButton.YesNo)
                                   End Sub)


            ' The button pressed is also returned as text in the value, for example "Yes" or "No",
            ' so callers can read it as well as the result code.
            Dim commandPerformResult As New PerformResult(macroPerformResultResult:=PerformResult.ResultEnum.Success, macroPerformResultMessage:="", macroPerformResultValue:=messageBoxResult.ToString)

            ' Yes or OK maps to Success and anything else to Failed. A No answer is therefore
            ' reported as a failure rather than an error, and callers can use that to stop further
            ' steps.
            Select Case messageBoxResult
              Case MessageBoxResult.OK, MessageBoxResult.Yes
                commandPerformResult.Result = PerformResult.ResultEnum.Success
              Case Else
                commandPerformResult.Result = PerformResult.ResultEnum.Failed
            End Select

            quickDebug(methodName, "message box result " & commandPerformResult.ToString)
            Return commandPerformResult

          Catch ex As Exception
            ' Any exception from the dispatch or the message box is turned into GenericFail
            ' carrying the exception text, so the caller still gets a result.
            quickDebug(methodName, "Exception " & ex.Message)
            Return New PerformResult(PerformResult.ResultEnum.GenericFail, ex.Message)

          End Try

        ' Returns the machine's NetBIOS name as a string; no parameters are read by this or any of
        ' the clock verbs.
        Case SystemCommandTypeEnum.GetComputerName
          Dim retv As String = System.Environment.MachineName
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        ' Each clock verb reads Date.Now or Date.UtcNow on its own, so separate calls can straddle
        ' a tick. For example, reading the minute at 10:59:59.9 and the hour a moment later can
        ' give 59 and 11.
        Case SystemCommandTypeEnum.GetCurrentHour
          ' Local time follows the machine's time zone. On a machine set to UTC+2 at 01:30 local
          ' time, GetCurrentHour returns 1 while GetCurrentHourUtc returns 23.
          Dim retv As Integer = Date.Now.Hour
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        ' Hours run 0 to 23, minutes and seconds 0 to 59, months 1 to 12 and days 1 to 31, all
        ' returned as integers.
        Case SystemCommandTypeEnum.GetCurrentHourUtc
          Dim retv As Integer = Date.UtcNow.Hour
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentMinute
          Dim retv As Integer = Date.Now.Minute
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentMinuteUtc
          Dim retv As Integer = Date.UtcNow.Minute
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentSecond
          Dim retv As Integer = Date.Now.Second
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentSecondUtc
          Dim retv As Integer = Date.UtcNow.Second
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentYear
          Dim retv As Integer = Date.Now.Year
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        ' Near midnight on New Year the local and UTC years can differ by one, and so can the day
        ' and month values below.
        Case SystemCommandTypeEnum.GetCurrentYearUtc
          Dim retv As Integer = Date.UtcNow.Year
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentMonth
          Dim retv As Integer = Date.Now.Month
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentMonthUtc
          Dim retv As Integer = Date.UtcNow.Month
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentDay
          Dim retv As Integer = Date.Now.Day
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentDayUtc
          Dim retv As Integer = Date.UtcNow.Day
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        ' DayOfWeek.ToString gives the enum member name, for example "Monday", whatever the
        ' machine's culture is.
        Case SystemCommandTypeEnum.GetCurrentDayOfWeek
          Dim retv As String = Date.Now.DayOfWeek.ToString
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
        Case SystemCommandTypeEnum.GetCurrentDayOfWeekUtc
          Dim retv As String = Date.UtcNow.DayOfWeek.ToString
          quickDebug(methodName, "returning " & retv)
          Return New PerformResult(PerformResult.ResultEnum.Success, "", retv)
      End Select

      ' Reached only when no case matched, because every case above returns. The original verb
      ' text is echoed in the message to help trace bad command lines.
      quickDebug(methodName, "failed, unknown command")
      Return New PerformResult(PerformResult.ResultEnum.BadVerb, "invalid verb:" & objectVerb)
    End Function

    ''' <summary>
    ''' Builds a new list on each call from a fixed table of 17 entries, one for each verb handled
    ''' above, all in the Software area. Parameters names the expected argument; it is empty for
    ''' verbs that take none. Being Shared, it needs no Processor instance.
    ''' </summary>
    Private Shared Function GetAllSystemCommands() As List(Of CommandDetailsStructure)
      'return a list of all commands defined
      Dim retv As New List(Of CommandDetailsStructure)(New CommandDetailsStructure() {
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "ShowMessage", .Description = "Shows a message box on screen", .Parameters = "messageText", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "ShowMessageYesNo", .Description = "Shows a message box on screen with a Yes/No choice. If the user clicks No then the command finishes immediately and any further command lines are skipped.", .Parameters = "messageText", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetComputerName", .Description = "Returns the name of the computer", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentHour", .Description = "Returns the current Hour read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentHourUtc", .Description = "Returns the current UTC Hour read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentMinute", .Description = "Returns the current Minute read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentMinuteUtc", .Description = "Returns the current UTC Minute read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentSecond", .Description = "Returns the current Second read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentSecondUtc", .Description = "Returns the current UTC Second read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentYear", .Description = "Returns the current Year read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentYearUtc", .Description = "Returns the current UTC Year read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentMonth", .Description = "Returns the current Month read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentMonthUtc", .Description = "Returns the current UTC Month read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentDay", .Description = "Returns the current Day read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentDayUtc", .Description = "Returns the current UTC Day read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentDayOfWeek", .Description = "Returns the current DayOfWeek (e.g. Monday/Tuesday etc.) read from the system clock", .Parameters = "", .Notes = ""},
                                                     New CommandDetailsStructure() With {.Area = AreaEnum.Software, .Verb = "GetCurrentDayOfWeekUtc", .Description = "Returns the current UTC DayOfWeek (e.g. Monday/Tuesday etc.) read from the system clock", .Parameters = "", .Notes = ""}
                                                   })


      ' Callers get their own list, so adding to or removing from it does not change later calls.
      Return retv
    End Function

  End Class

End Namespace

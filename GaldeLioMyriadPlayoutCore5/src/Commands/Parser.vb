Imports System.ComponentModel
Imports System.Globalization

Namespace Commands

    ''' <summary>
    ''' Resolves a script's conditional lines, leaving in Result the lines to run:
    ''' <code>
    ''' #IF {Players.GetCount(0)>=5}
    '''   Players.PlayItemToExtro(-1,5,2)
    ''' #ELSE
    '''   Players.PlayItemToExtro(-1,1,2)
    ''' #END
    ''' </code>
    ''' A condition compares two items with = &lt;&gt; (or !=) &lt; &lt;= &gt; or &gt;=: as numbers when both
    ''' are, otherwise as text ignoring case, one pair of quotes removed. Each item is first given to
    ''' GetValueCallback, whose answer stands for it; a callback that cancels ends the script there
    ''' (Result keeps the lines before). #IF blocks may nest.
    ''' </summary>
    Public Class Parser

        Private Shared ReadOnly _Operators As String() = {"<=", ">=", "<>", "!=", "=", "<", ">"}

        Public Property GetValueCallback As Func(Of String, CancelEventArgs, Object)

        Public Property Result As New List(Of String)

        Public Property LastError As String = ""

        ''' <summary>
        ''' False, with LastError telling why, when a condition or the #IF/#ELSE/#END structure is
        ''' wrong.
        ''' </summary>
        Public Function Parse(lines As List(Of String)) As Boolean
            EnterMethod2(DebugMode.Maximum, $"{lines.Count} lines")
            Result = New List(Of String)
            ' One entry per open #IF: whether its lines (so far) are run, and whether its
            ' condition held.
            Dim blocks As New Stack(Of Tuple(Of Boolean, Boolean))
            Dim cancel As New CancelEventArgs
            For Each line In lines
                Dim text = line.Trim()
                Dim running = blocks.Count = 0 OrElse blocks.Peek().Item1
                If text.StartsWith("#if", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim holds As Boolean = False
                    If running Then
                        If Not Evaluate(text.Substring(3).Trim(), holds, cancel) Then Return Failed(line)
                        If cancel.Cancel Then Exit For
                    End If
                    blocks.Push(Tuple.Create(running AndAlso holds, holds))
                ElseIf text.StartsWith("#else", StringComparison.InvariantCultureIgnoreCase) Then
                    If blocks.Count = 0 Then Return Failed(line, "#ELSE without #IF")
                    Dim block = blocks.Pop()
                    Dim outerRunning = blocks.Count = 0 OrElse blocks.Peek().Item1
                    blocks.Push(Tuple.Create(outerRunning AndAlso Not block.Item2, True))
                ElseIf text.StartsWith("#end", StringComparison.InvariantCultureIgnoreCase) Then
                    If blocks.Count = 0 Then Return Failed(line, "#END without #IF")
                    blocks.Pop()
                ElseIf running Then
                    Result.Add(line)
                End If
            Next
            If blocks.Count > 0 AndAlso Not cancel.Cancel Then Return Failed(lines.Last(), "#IF without #END")
            ExitMethod2(DebugMode.Maximum, $"{Result.Count} lines")
            Return True
        End Function

        Private Function Failed(line As String, Optional reason As String = "") As Boolean
            LastError = If(reason > "", $"{reason}: '{line}'", $"invalid condition: '{line}'")
            ExitMethod2(DebugMode.Maximum, LastError)
            Return False
        End Function

        ''' <summary>
        ''' Works out "{left op right}" (the braces are optional); False when it has no operator.
        ''' </summary>
        Private Function Evaluate(condition As String, ByRef holds As Boolean, cancel As CancelEventArgs) As Boolean
            If condition.StartsWith("{") AndAlso condition.EndsWith("}") Then condition = condition.Substring(1, condition.Length - 2)
            Dim position As Integer = -1
            Dim op As String = Nothing
            If Not FindOperator(condition, position, op) Then Return False

            Dim left = GetValue(condition.Substring(0, position).Trim(), cancel)
            Dim right = If(cancel.Cancel, "", GetValue(condition.Substring(position + op.Length).Trim(), cancel))
            Dim leftNumber, rightNumber As Double
            Dim comparison As Integer
            If Double.TryParse(left, NumberStyles.Float, CultureInfo.InvariantCulture, leftNumber) AndAlso
               Double.TryParse(right, NumberStyles.Float, CultureInfo.InvariantCulture, rightNumber) Then
                comparison = leftNumber.CompareTo(rightNumber)
            Else
                comparison = String.Compare(left, right, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case op
                Case "=" : holds = comparison = 0
                Case "<>", "!=" : holds = comparison <> 0
                Case "<" : holds = comparison < 0
                Case "<=" : holds = comparison <= 0
                Case ">" : holds = comparison > 0
                Case ">=" : holds = comparison >= 0
            End Select
            Return True
        End Function

        ''' <summary>
        ''' The first operator outside quotes and brackets, so a command's own parameters can hold
        ''' one.
        ''' </summary>
        Private Shared Function FindOperator(condition As String, ByRef position As Integer, ByRef op As String) As Boolean
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            For i = 0 To condition.Length - 1
                Select Case condition(i)
                    Case """"c : quoted = Not quoted
                    Case "("c, "["c : If Not quoted Then depth += 1
                    Case ")"c, "]"c : If Not quoted Then depth -= 1
                    Case Else
                        Dim at = i
                        If Not quoted AndAlso depth = 0 Then
                            Dim found = _Operators.FirstOrDefault(Function(o) String.CompareOrdinal(condition, at, o, 0, o.Length) = 0)
                            If found IsNot Nothing Then
                                position = i
                                op = found
                                Return True
                            End If
                        End If
                End Select
            Next
            Return False
        End Function

        Private Function GetValue(item As String, cancel As CancelEventArgs) As String
            Dim value = If(GetValueCallback Is Nothing, item, CStr(GetValueCallback(item, cancel)))
            value = If(value, "").Trim()
            If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
            Return value
        End Function

    End Class

End Namespace

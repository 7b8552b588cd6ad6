Imports System.Runtime.CompilerServices

''' <summary>
''' The debug log. An entry is written to the trace listeners when its mode is not Off and is
''' no higher than the module's DebugMode, so AdHocDisable (above Maximum) is never written.
''' Errors are always written.
''' </summary>
Public Module ___BRDebug

    Private ReadOnly _Lock As New Object
    Private _IndentLevel As Integer

    ''' <summary>
    ''' The application's debug level. Off writes nothing but errors.
    ''' </summary>
    Public Property DebugMode As DebugMode = DebugMode.Off

    Private Function IsEnabled(mode As DebugMode) As Boolean
        Return mode <> DebugMode.Off AndAlso mode <= DebugMode
    End Function

    Private Sub WriteLine(text As String)
        SyncLock _Lock
            Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} [{Threading.Thread.CurrentThread.ManagedThreadId}] {New String(" "c, _IndentLevel * 2)}{text}")
        End SyncLock
    End Sub

    Public Sub Append(message As String, Optional mode As DebugMode = DebugMode.Normal, Optional indent As DebugIndent = DebugIndent.None)
        If Not IsEnabled(mode) Then Exit Sub
        SyncLock _Lock
            If indent = DebugIndent.Outdent Then _IndentLevel = Math.Max(0, _IndentLevel - 1)
            If indent = DebugIndent.ResetIndent Then _IndentLevel = 0
            WriteLine(message)
            If indent = DebugIndent.Indent Then _IndentLevel += 1
        End SyncLock
    End Sub

    Public Sub EnterMethod2(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
                            <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        Append($"> {memberName} {message} ({IO.Path.GetFileName(filePath)}:{lineNumber})", mode, DebugIndent.Indent)
    End Sub

    Public Sub ExitMethod2(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
                           <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        Append($"< {memberName} {message} ({IO.Path.GetFileName(filePath)}:{lineNumber})", mode, DebugIndent.Outdent)
    End Sub

    Public Sub ExitMethod(mode As DebugMode, message As String, <CallerMemberName> Optional memberName As String = "")
        ExitMethod2(mode, message, memberName)
    End Sub

    ''' <summary>
    ''' Writes the error to the log whatever the debug level; unless silentMode is set it is
    ''' also written to the standard error stream for the user.
    ''' </summary>
    Public Function ReportError(action As String, ex As Exception, Optional silentMode As Boolean = False) As String
        Dim text As String = $"Error {action}: {ex?.Message}"
        WriteLine(text & If(ex Is Nothing, "", vbCrLf & ex.ToString()))
        If Not silentMode Then
            Console.Error.WriteLine(text)
        End If
        Return text
    End Function

    ''' <summary>
    ''' Sets DebugMode from the command line: /Debug gives Normal, /Debug=Maximum (or another
    ''' DebugMode name) that mode; without the switch the log stays as it is.
    ''' </summary>
    Public Sub InitDebug(dialogueName As String, args As List(Of String))
        Dim mode As DebugMode
        For Each arg In args
            If arg.Equals("/Debug", StringComparison.OrdinalIgnoreCase) Then
                DebugMode = DebugMode.Normal
            ElseIf arg.StartsWith("/Debug=", StringComparison.OrdinalIgnoreCase) AndAlso [Enum].TryParse(arg.Substring(7), True, mode) Then
                DebugMode = mode
            End If
        Next
        Append($"{dialogueName} debug log started ({DebugMode})", DebugMode.Normal)
    End Sub

    Public Sub EnterMethod(Optional mode As DebugMode = DebugMode.Normal, <CallerMemberName> Optional memberName As String = "")
        Append($"> {memberName}", mode, DebugIndent.Indent)
    End Sub

    Public Sub ExitMethod(Optional message As String = "", <CallerMemberName> Optional memberName As String = "")
        Append($"< {memberName} {message}", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Sub ExitMethod(mode As DebugMode)
        Append("<", mode, DebugIndent.Outdent)
    End Sub

End Module

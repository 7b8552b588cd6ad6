Imports System.Runtime.CompilerServices

''' <summary>
''' The debug log. An entry is written to the trace listeners when its mode is not Off and is
''' no higher than the module's DebugMode, so AdHocDisable (above Maximum) is never written.
''' Errors are always written.
''' </summary>
Public Module ___BRDebug

    Private ReadOnly _Lock As New Object
    Private _IndentLevel As Integer
    Private _LogFile As String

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

    Public Sub EnterMethod2(Optional mode As DebugMode = DebugMode.Normal, Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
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
    ''' Shows the user an error that is not reported silently: a windowed program sets it (to a
    ''' message box, unless its message boxes are suppressed); elsewhere it stays Nothing.
    ''' </summary>
    Public Property ShowError As Action(Of String)

    ''' <summary>
    ''' Writes the error to the log whatever the debug level; unless silentMode is set it is
    ''' also written to the standard error stream and shown by ShowError for the user. ex is the
    ''' exception, or the text of the error when there is none.
    ''' </summary>
    Public Function ReportError(action As String, Optional ex As Object = Nothing, Optional silentMode As Boolean = False) As String
        Dim exception As Exception = TryCast(ex, Exception)
        Dim text As String = $"Error {action}: {If(exception?.Message, ex)}"
        WriteLine(text & If(exception Is Nothing, "", vbCrLf & exception.ToString()))
        If Not silentMode Then
            Console.Error.WriteLine(text)
            ShowError?.Invoke(text)
        End If
        Return text
    End Function

    ''' <summary>
    ''' As ReportError(action, ex, silentMode), with the type of the object that reports it first.
    ''' </summary>
    Public Function ReportError(Optional context As Object = Nothing, Optional action As String = "", Optional ex As Exception = Nothing, Optional silentMode As Boolean = False) As String
        Return ReportError(If(context Is Nothing, "", $"{context.GetType().Name}: ") & action, ex, silentMode)
    End Function

    ''' <summary>
    ''' Reports the error to the user even over windows that stay on top.
    ''' </summary>
    Public Function ReportErrorTopMost(action As String, ex As Exception) As String
        Return ReportError(action, ex, False)
    End Function

    ''' <summary>
    ''' Sets up the application's debug log. Without a mode, "/debug" among args (as
    ''' Environment.GetCommandLineArgs gives them) turns it on at Normal, "/debug=Maximum" at that
    ''' mode. When on, it is written to "&lt;program&gt;&lt;customFilePart&gt;.log" in the
    ''' temporary folder.
    ''' </summary>
    Public Sub InitDebug(customFilePart As String, args As List(Of String), Optional mode As DebugMode = DebugMode.Off)
        If mode = DebugMode.Off Then
            Dim arg As String = args?.FirstOrDefault(Function(a) a.StartsWith("/debug", StringComparison.OrdinalIgnoreCase))
            If arg IsNot Nothing AndAlso Not [Enum].TryParse(arg.Substring(6).TrimStart("="c), True, mode) Then mode = DebugMode.Normal
        End If
        DebugMode = mode
        If mode = DebugMode.Off Then Exit Sub
        Dim program As String = IO.Path.GetFileNameWithoutExtension(If(args?.FirstOrDefault(), "debug"))
        _LogFile = IO.Path.Combine(IO.Path.GetTempPath(), $"{program}{customFilePart}.log")
        Trace.Listeners.Add(New TextWriterTraceListener(_LogFile))
        Trace.AutoFlush = True
    End Sub

    Public Sub InitDebug(args As List(Of String))
        InitDebug("", args)
    End Sub

    Public Sub EnterMethod(Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
                           <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        EnterMethod2(DebugMode.Normal, message, memberName, filePath, lineNumber)
    End Sub

    Public Sub EnterMethod(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
                           <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        EnterMethod2(mode, message, memberName, filePath, lineNumber)
    End Sub

    Public Sub ExitMethod(Optional message As String = "", <CallerMemberName> Optional memberName As String = "",
                          <CallerFilePath> Optional filePath As String = "", <CallerLineNumber> Optional lineNumber As Integer = 0)
        ExitMethod2(DebugMode.Normal, message, memberName, filePath, lineNumber)
    End Sub

    ''' <summary>
    ''' Takes no caller information, which would make ExitMethod(mode, message) ambiguous; the
    ''' caller comes from the stack, and only when the entry is written.
    ''' </summary>
    Public Sub ExitMethod(mode As DebugMode)
        If Not IsEnabled(mode) Then Exit Sub
        Dim caller As New StackFrame(1, True)
        ExitMethod2(mode, "", caller.GetMethod().Name, If(caller.GetFileName(), ""), caller.GetFileLineNumber())
    End Sub

    Public Sub Append2(mode As DebugMode, message As String)
        Append(message, mode)
    End Sub

    Public Sub AppendException(mode As DebugMode, ex As Exception)
        Append($"Exception: {ex}", mode)
    End Sub

    ''' <summary>
    ''' Writes the exception at the Errors level, so at every level but Off.
    ''' </summary>
    Public Sub AppendException2(ex As Exception)
        AppendException(DebugMode.Errors, ex)
    End Sub

    ''' <summary>
    ''' One line for the named method at the Normal level: "method: text".
    ''' </summary>
    Public Sub quickDebug(methodName As String, text As String)
        Append($"{methodName}: {text}", DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' One line of detail from the calling method, at the Maximum level.
    ''' </summary>
    Public Sub DebugInfo(Optional message As String = "", <CallerMemberName> Optional memberName As String = "")
        Append($"{memberName}: {message}", DebugMode.Maximum)
    End Sub

    ''' <summary>
    ''' True when the debug log is on.
    ''' </summary>
    Public ReadOnly Property DebugEnabled As Boolean
        Get
            Return DebugMode <> DebugMode.Off
        End Get
    End Property

    ''' <summary>
    ''' Deletes the logs beside the current one that share its program name (those of other
    ''' custom parts) and were last written more than a week ago. Nothing when the log is off.
    ''' </summary>
    Public Function CleanupAsync() As Task
        If _LogFile Is Nothing Then Return Task.CompletedTask
        Dim program As String = IO.Path.GetFileNameWithoutExtension(If(Environment.GetCommandLineArgs().FirstOrDefault(), "debug"))
        Return Task.Run(Sub()
                            For Each file As String In IO.Directory.GetFiles(IO.Path.GetDirectoryName(_LogFile), $"{program}*.log")
                                If file <> _LogFile AndAlso IO.File.GetLastWriteTime(file) < Date.Now.AddDays(-7) Then IO.File.Delete(file)
                            Next
                        End Sub)
    End Function

End Module

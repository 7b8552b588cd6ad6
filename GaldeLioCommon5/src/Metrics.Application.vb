Imports System.Windows

''' <summary>
''' Usage metrics of a desktop application. Nothing is sent anywhere: events are recorded in the
''' debug log, and there is no update service to ask.
''' </summary>
Partial Public Class Metrics

    Public Enum CheckingReasonEnum
        ManualCheck = 0
        Manual = ManualCheck
    End Enum

    Private ReadOnly _Started As Date = Now

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Watches the application; with trackUnhandledExceptions its unhandled exceptions are
    ''' recorded too.
    ''' </summary>
    Public Sub New(application As Application, trackUnhandledExceptions As Boolean)
        If trackUnhandledExceptions Then
            AddHandler application.DispatcherUnhandledException, Sub(s, e) RecordEvent("UnhandledException", e.Exception.Message)
        End If
    End Sub

    ''' <summary>
    ''' Crash reports stay on this computer: there is nothing to send.
    ''' </summary>
    Public Function SendCrashReportsToHockeyAppAsync() As Task
        Return Task.CompletedTask
    End Function

    Public Sub ApplicationStartupFinished()
        RecordEvent("ApplicationStartupFinished", $"{_ApplicationName} in {(Now - _Started).TotalSeconds:0.0} s")
    End Sub

    ''' <summary>
    ''' Whether a newer version is available: no update service is reachable, so none is.
    ''' </summary>
    Public Function CheckForUpdatesOnHockeyAppAsync(reason As CheckingReasonEnum) As Task(Of Boolean)
        RecordEvent("CheckForUpdates", reason.ToString())
        Return Task.FromResult(False)
    End Function

    Private Shared Sub RecordEvent(name As String, details As String)
        ___BRDebug.Append($"Metrics: {name} {details}", DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Records a window's use: when it opens, closes, and the events the window tracks.
    ''' </summary>
    Public Class WindowWatcher

        Private ReadOnly _WindowName As String

        Public Sub New(window As Window)
            _WindowName = window.GetType().Name
            AddHandler window.Loaded, Sub() RecordEvent("WindowOpened", _WindowName)
            AddHandler window.Closed, Sub() RecordEvent("WindowClosed", _WindowName)
        End Sub

        Public Sub TrackEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value.ToInvariantString()}"))
            RecordEvent(eventName, $"{_WindowName} {String.Join(", ", values)}")
        End Sub

        ''' <summary>
        ''' Records the exception as the event "name exception", with its message.
        ''' </summary>
        Public Sub TrackException(ex As Exception, eventName As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim withMessage As New Dictionary(Of String, String)(If(properties, New Dictionary(Of String, String))) From {{"exception", ex?.Message}}
            TrackEvent($"{eventName} exception", withMessage, metrics)
        End Sub

        Public Sub UserClickedOk()
            TrackEvent("UserClickedOk")
        End Sub

        Public Sub UserClickedCancel()
            TrackEvent("UserClickedCancel")
        End Sub

    End Class

End Class

Partial Public Class Metrics

    ''' <summary>
    ''' Usage events of one object. They are recorded locally, in the debug log, under the
    ''' owner's type name; nothing is sent over the network. While the Timer event has a handler
    ''' it is raised once an hour, for the owner's periodic statistics.
    ''' </summary>
    Public Class ObjectWatcher

        Private Const TimerIntervalMs As Double = 60 * 60 * 1000

        Private ReadOnly _OwnerName As String
        Private ReadOnly _Timer As New System.Timers.Timer(TimerIntervalMs)
        Private _TimerHandlers As TimerEventHandler

        Public Delegate Sub TimerEventHandler(sender As ObjectWatcher, e As TimerElapsedEventArgs)

        Public Class TimerElapsedEventArgs
            Inherits EventArgs
        End Class

        Public Sub New(owner As Object)
            _OwnerName = If(owner?.GetType().Name, "")
            AddHandler _Timer.Elapsed, Sub(s, e) RaiseEvent Timer(Me, New TimerElapsedEventArgs)
        End Sub

        Public Custom Event Timer As TimerEventHandler
            AddHandler(value As TimerEventHandler)
                _TimerHandlers = CType([Delegate].Combine(_TimerHandlers, value), TimerEventHandler)
                _Timer.Start()
            End AddHandler
            RemoveHandler(value As TimerEventHandler)
                _TimerHandlers = CType([Delegate].Remove(_TimerHandlers, value), TimerEventHandler)
                If _TimerHandlers Is Nothing Then _Timer.Stop()
            End RemoveHandler
            RaiseEvent(sender As ObjectWatcher, e As TimerElapsedEventArgs)
                _TimerHandlers?.Invoke(sender, e)
            End RaiseEvent
        End Event

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing,
                              Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim values As New List(Of String)
            If properties IsNot Nothing Then values.AddRange(properties.Select(Function(p) $"{p.Key}={p.Value}"))
            If metrics IsNot Nothing Then values.AddRange(metrics.Select(Function(m) $"{m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append($"Metrics: {_OwnerName}.{name} {String.Join(" ", values)}", DebugMode.Normal)
        End Sub

        ''' <summary>
        ''' Records the exception as the event "name exception", with its message.
        ''' </summary>
        Public Sub TrackException(ex As Exception, name As String, Optional properties As Dictionary(Of String, String) = Nothing,
                                  Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim withMessage As New Dictionary(Of String, String)(If(properties, New Dictionary(Of String, String))) From {{"exception", ex?.Message}}
            TrackEvent($"{name} exception", withMessage, metrics)
        End Sub

    End Class

    ''' <summary>
    ''' The usage events of a view (a tile or an editor window), recorded as an ObjectWatcher's.
    ''' </summary>
    Public Class ViewWatcher
        Inherits ObjectWatcher

        Public Sub New(view As Object)
            MyBase.New(view)
        End Sub

    End Class

End Class

Partial Public Class Metrics

    ''' <summary>
    ''' Usage events of one object. They are recorded locally, in the debug log, under the
    ''' owner's type name; nothing is sent over the network.
    ''' </summary>
    Public Class ObjectWatcher

        Private ReadOnly _OwnerName As String

        Public Sub New(owner As Object)
            _OwnerName = If(owner?.GetType().Name, "")
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing,
                              Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim values As New List(Of String)
            If properties IsNot Nothing Then values.AddRange(properties.Select(Function(p) $"{p.Key}={p.Value}"))
            If metrics IsNot Nothing Then values.AddRange(metrics.Select(Function(m) $"{m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append($"Metrics: {_OwnerName}.{name} {String.Join(" ", values)}", DebugMode.Normal)
        End Sub

    End Class

End Class

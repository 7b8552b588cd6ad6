''' <summary>
''' Usage metrics: events, values and durations of an application. Nothing is sent anywhere; each
''' one is recorded locally, in the debug log (___BRDebug).
''' </summary>
Public Class Metrics

    Private _ApplicationName As String = ""
    Private _Enabled As Boolean = True

    ''' <summary>
    ''' Names the application in the records that follow. The key and id were those of the online
    ''' service, which is not used.
    ''' </summary>
    Public Function InitialiseApplicationAsync(key As String, appId As String, applicationName As String, Optional enabled As Boolean = True) As Task
        _ApplicationName = applicationName
        _Enabled = enabled
        Return Task.CompletedTask
    End Function

    Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
        Record($"event {name}", properties, metrics?.ToDictionary(Function(m) m.Key, Function(m) m.Value.ToInvariantString()))
    End Sub

    Public Sub TrackMetric(name As String, value As Double, Optional properties As Dictionary(Of String, String) = Nothing)
        Record($"metric {name}={value.ToInvariantString()}", properties, Nothing)
    End Sub

    Private Sub Record(text As String, properties As Dictionary(Of String, String), values As Dictionary(Of String, String))
        If Not _Enabled Then Exit Sub
        Dim pairs = If(properties, New Dictionary(Of String, String)).Concat(If(values, New Dictionary(Of String, String))).Select(Function(p) $"{p.Key}={p.Value}")
        ___BRDebug.Append($"Metrics {_ApplicationName}: {text} {String.Join(", ", pairs)}", DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Properties from name/value pairs: ("reason", "missingAction") gives {reason=missingAction}.
    ''' </summary>
    Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            result(pairs(i)) = pairs(i + 1)
        Next
        Return result
    End Function

End Class

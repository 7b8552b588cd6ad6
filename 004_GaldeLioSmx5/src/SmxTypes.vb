' Nested class of plain auto-properties describing one loop: its Start and End times, repeat
' counters, enabled state, exit type and peak flag, with no logic attached.
Partial Public Class SmxTypes

    Public Class SmxLoop
        Public Property Reference As Integer

        Public Property Start As TimeSpan
        Public Property [End] As TimeSpan
        Public Property RepeatCount As UInteger

        Public Property RepeatsDone As UInteger
        Public Property RepeatsAdditional As UInteger

        Public Property IsEnabled As Boolean

        Public Property ExitedType As Smx.LoopExitedType

        Public Property RepeatsRead As UInteger

        Public Property CurrentIteration As UInteger

        Public Property HavePeaks As Boolean

    End Class

End Class

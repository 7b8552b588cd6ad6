''' <summary>
''' An empty window: the playout knows its type only to close any that is open at logout, with its
''' editors and reports.
''' </summary>
Partial Public Class EditClockWindow

End Class

''' <summary>
''' The window that edits a clock, as the playout knows it: one of the windows it closes at logout.
''' </summary>
Partial Public Class EditClockWindow

End Class

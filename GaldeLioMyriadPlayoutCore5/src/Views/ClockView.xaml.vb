Imports System.Windows.Threading

''' <summary>
''' The time and date, each second; settings: timeFormat, dateFormat ("": no date).
''' </summary>
Partial Public Class ClockView

    Private WithEvents _Timer As DispatcherTimer

    Public Overrides Sub StartTile()
        ' The timer is created once and reused when the tile is started again.
        If _Timer Is Nothing Then _Timer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
        ' Shown at once rather than after the first one-second tick.
        ShowTime()
        _Timer.Start()
    End Sub

    Public Overrides Sub StopTile(unloading As Boolean)
        _Timer?.Stop()
    End Sub

    Private Sub ShowTime() Handles _Timer.Tick
        Dim now = Date.Now
        ' The formats are read on every tick, so a settings change shows within a second.
        TimeText.Text = now.ToString(ReadXmlValue(Settings, "timeFormat", "HH:mm:ss"))
        Dim dateFormat = ReadXmlValue(Settings, "dateFormat", "D")
        ' The default "D" is the long date pattern; an empty format blanks the date.
        DateText.Text = If(dateFormat = "", "", now.ToString(dateFormat))
    End Sub

End Class

''' <summary>
''' The events of the directory's log (EventsList.ItemsSource), newest first.
''' </summary>
Partial Public Class HistoryWindow
End Class

Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Lets the user choose a date and a time of day.
''' </summary>
Partial Public Class SelectDateTimeWindow

    Public Class SelectDateTimeWindowParams
        ''' <summary>
        ''' Only whole hours can be chosen (a time at the end of a range: the hour's last second).
        ''' </summary>
        Public Property TimeCanOnlySelectHours As Boolean
    End Class

    Private Sub New(value As Date, caption As String, params As SelectDateTimeWindowParams)
        InitializeComponent()
        CaptionText.Text = caption
        SetDateTimeBoxes(DateBox, TimeBox, value, params, False)
    End Sub

    ''' <summary>
    ''' True, with the date and time chosen in value, when the user clicks OK.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, ByRef value As Date, title As String, caption As String, params As SelectDateTimeWindowParams) As Boolean
        Dim selectWindow As New SelectDateTimeWindow(value, caption, If(params, New SelectDateTimeWindowParams)) With {.Owner = owner, .Title = title}
        If Not selectWindow.ShowDialog() Then Return False
        value = ReadDateTimeBoxes(selectWindow.DateBox, selectWindow.TimeBox).Value
        Return True
    End Function

    ''' <summary>
    ''' Fills a date box and a time box (a list of the hours; typed "HH:mm:ss" unless only
    ''' hours can be chosen) with the value.
    ''' </summary>
    Friend Shared Sub SetDateTimeBoxes(dateBox As DatePicker, timeBox As ComboBox, value As Date, params As SelectDateTimeWindowParams, endOfHour As Boolean)
        Dim hourEnd As TimeSpan = If(endOfHour, New TimeSpan(0, 59, 59), TimeSpan.Zero)
        timeBox.ItemsSource = Enumerable.Range(0, 24).Select(Function(h) (TimeSpan.FromHours(h) + hourEnd).ToString("hh\:mm\:ss")).ToList()
        timeBox.IsEditable = Not params.TimeCanOnlySelectHours
        dateBox.SelectedDate = value.Date
        timeBox.Text = If(params.TimeCanOnlySelectHours, TimeSpan.FromHours(value.Hour) + hourEnd, value.TimeOfDay).ToString("hh\:mm\:ss")
    End Sub

    ''' <summary>
    ''' The date and time the boxes hold, or Nothing when either is not valid.
    ''' </summary>
    Friend Shared Function ReadDateTimeBoxes(dateBox As DatePicker, timeBox As ComboBox) As Date?
        Dim time As TimeSpan
        If dateBox.SelectedDate Is Nothing OrElse Not TimeSpan.TryParse(timeBox.Text, Globalization.CultureInfo.InvariantCulture, time) OrElse time.Days > 0 Then Return Nothing
        Return dateBox.SelectedDate.Value.Date + time
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If ReadDateTimeBoxes(DateBox, TimeBox).HasValue Then DialogResult = True
    End Sub

End Class

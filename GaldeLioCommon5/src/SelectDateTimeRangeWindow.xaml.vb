Imports System.Windows

''' <summary>
''' Lets the user choose a range of dates and times, its end not before its start.
''' </summary>
Partial Public Class SelectDateTimeRangeWindow

    Private Sub New(fromValue As Date, toValue As Date, caption As String, params As SelectDateTimeWindow.SelectDateTimeWindowParams)
        InitializeComponent()
        CaptionText.Text = caption
        SelectDateTimeWindow.SetDateTimeBoxes(FromDateBox, FromTimeBox, fromValue, params, False)
        ' The to boxes are filled with endOfHour True, so when only hours can be chosen the end
        ' shows the hour's last second: a toValue of 14:20 shows as "14:59:59", while a fromValue
        ' of 14:20 shows as "14:00:00".
        SelectDateTimeWindow.SetDateTimeBoxes(ToDateBox, ToTimeBox, toValue, params, True)
    End Sub

    ''' <summary>
    ''' True, with the range chosen in fromValue and toValue, when the user clicks OK.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, ByRef fromValue As Date, ByRef toValue As Date, title As String, caption As String,
                                          params As SelectDateTimeWindow.SelectDateTimeWindowParams) As Boolean
        Dim selectWindow As New SelectDateTimeRangeWindow(fromValue, toValue, caption, If(params, New SelectDateTimeWindow.SelectDateTimeWindowParams)) With {.Owner = owner, .Title = title}
        If Not selectWindow.ShowDialog() Then Return False
        ' The dialog only returns True after OkButton_Click read both ends as valid, so these
        ' second reads of the same boxes give the values that were checked.
        fromValue = SelectDateTimeWindow.ReadDateTimeBoxes(selectWindow.FromDateBox, selectWindow.FromTimeBox).Value
        toValue = SelectDateTimeWindow.ReadDateTimeBoxes(selectWindow.ToDateBox, selectWindow.ToTimeBox).Value
        Return True
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim fromValue As Date? = SelectDateTimeWindow.ReadDateTimeBoxes(FromDateBox, FromTimeBox)
        Dim toValue As Date? = SelectDateTimeWindow.ReadDateTimeBoxes(ToDateBox, ToTimeBox)
        ' Equal ends are accepted as a zero-length range. An end before the start, or a box that
        ' can't be read, leaves the window open with no message.
        If fromValue.HasValue AndAlso toValue.HasValue AndAlso fromValue <= toValue Then DialogResult = True
    End Sub

End Class

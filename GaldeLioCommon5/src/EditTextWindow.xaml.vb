Imports System.Windows

''' <summary>
''' Edits a text of several lines; ShowDialog is True when the user clicks OK.
''' </summary>
Partial Public Class EditTextWindow

    Public Property TextString As String
        Get
            Return TextStringTextBox.Text
        End Get
        Set(value As String)
            TextStringTextBox.Text = value
        End Set
    End Property

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

End Class

''' <summary>
''' Changes the password of the user logged in: DialogResult is True once changed.
''' </summary>
Partial Public Class PasswordWindow

    Private ReadOnly _Directory As DirectoryDatabase

    Friend Sub New(directory As DirectoryDatabase)
        InitializeComponent()
        _Directory = directory
        CurrentPasswordInput.Focus()
    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' The new password must match its confirmation before the directory is asked, so a typing
        ' mismatch never reaches ChangeCurrentUserPasswordAsync.
        If NewPasswordInput.Password <> ConfirmPasswordInput.Password Then
            MessageText.Text = "The new passwords are not the same."
        ElseIf Await _Directory.ChangeCurrentUserPasswordAsync(CurrentPasswordInput.Password, NewPasswordInput.Password) Then
            DialogResult = True
        Else
            ' Any False result from the directory is shown as a wrong current password, and the
            ' window stays open for another try.
            MessageText.Text = "The current password is not correct."
        End If
    End Sub

End Class

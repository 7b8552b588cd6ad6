''' <summary>
''' Asks for a login name and password and logs that contact in: DialogResult is True once
''' logged in.
''' </summary>
Partial Public Class LoginWindow

    Private ReadOnly _Directory As DirectoryDatabase

    Friend Sub New(directory As DirectoryDatabase, loginName As String)
        InitializeComponent()
        _Directory = directory
        LoginNameBox.Text = loginName
        If loginName > "" Then PasswordInput.Focus() Else LoginNameBox.Focus()
    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim contact As Contact = Await _Directory.CheckLoginAsync(LoginNameBox.Text.Trim(), PasswordInput.Password, False)
        If contact IsNot Nothing AndAlso _Directory.LoginContact(contact, False) Then
            DialogResult = True
        Else
            MessageText.Text = "The login name or password is not correct."
            PasswordInput.Clear()
        End If
    End Sub

End Class

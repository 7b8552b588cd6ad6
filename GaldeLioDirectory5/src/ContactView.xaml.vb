''' <summary>
''' The details of a contact, edited in place and saved by SaveAsync. The password is changed
''' only when a new one is typed. Only a user who manages contacts changes the group, settings
''' and permissions.
''' </summary>
Partial Public Class ContactView

    Private _Directory As DirectoryDatabase
    Private _Contact As Contact
    Private _EditPermissions As Func(Of ContactView, PermissionsList, Boolean)

    Friend Async Function InitialiseAsync(directory As DirectoryDatabase, contact As Contact, editPermissions As Func(Of ContactView, PermissionsList, Boolean)) As Task
        _Directory = directory
        _Contact = contact
        _EditPermissions = editPermissions
        LoginNameBox.Text = contact.LoginName
        NameBox.Text = contact.Name
        CanChangePasswordBox.IsChecked = contact.LoginCanChangePassword
        SystemAccountBox.IsChecked = contact.IsSystemAccount
        GroupBox.ItemsSource = Await directory.ReadSecurityGroupsAsync(False)
        GroupBox.SelectedValue = contact.SecurityGroupReference
        Dim canManage As Boolean = directory.CurrentUserCan(DirectoryPermissions.ManageContactsId)
        For Each element As UIElement In {GroupBox, CanChangePasswordBox, SystemAccountBox, PermissionsButton}
            element.IsEnabled = canManage
        Next
    End Function

    ''' <summary>
    ''' False, with a message, when the contact can't be saved.
    ''' </summary>
    Friend Async Function SaveAsync() As Task(Of Boolean)
        With _Contact
            .LoginName = LoginNameBox.Text.Trim()
            .Name = NameBox.Text.Trim()
            .SecurityGroupReference = If(GroupBox.SelectedValue, 0)
            .LoginCanChangePassword = CanChangePasswordBox.IsChecked = True
            .IsSystemAccount = SystemAccountBox.IsChecked = True
        End With
        If Await _Directory.SaveContactAsync(_Contact, If(PasswordInput.Password = "", Nothing, PasswordInput.Password), False) Then Return True
        MessageBox.Show($"The contact could not be saved (is the login name '{_Contact.LoginName}' taken?).", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Return False
    End Function

    Private Sub PermissionsButton_Click(sender As Object, e As RoutedEventArgs) Handles PermissionsButton.Click
        _EditPermissions?.Invoke(Me, _Contact.Permissions)
    End Sub

End Class

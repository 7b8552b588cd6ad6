''' <summary>
''' The security groups: new ones are added, and the selected one's permissions edited by the
''' program's editPermissions (which marks it edited). DialogResult is True on OK.
''' </summary>
Partial Public Class DirectorySettingsWindow

    Private ReadOnly _Groups As List(Of SecurityGroupViewModel)
    Private ReadOnly _EditPermissions As Func(Of DirectorySettingsWindow, SecurityGroupViewModel, Boolean)

    Friend Sub New(groups As List(Of SecurityGroupViewModel), editPermissions As Func(Of DirectorySettingsWindow, SecurityGroupViewModel, Boolean))
        InitializeComponent()
        _Groups = groups
        _EditPermissions = editPermissions
        GroupsList.ItemsSource = groups
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        If NewGroupBox.Text.Trim() = "" Then Exit Sub
        _Groups.Add(New SecurityGroupViewModel With {.Name = NewGroupBox.Text.Trim(), .IsEdited = True})
        GroupsList.Items.Refresh()
        NewGroupBox.Clear()
    End Sub

    Private Sub PermissionsButton_Click(sender As Object, e As RoutedEventArgs) Handles PermissionsButton.Click
        If GroupsList.SelectedItem IsNot Nothing Then _EditPermissions?.Invoke(Me, GroupsList.SelectedItem)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

End Class

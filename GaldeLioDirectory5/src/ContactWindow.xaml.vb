''' <summary>
''' A contact to edit (a new one when its Reference is 0), saved to the directory by Save.
''' </summary>
Partial Public Class ContactWindow

    Private ReadOnly _Directory As DirectoryDatabase

    Public Sub New(directory As DirectoryDatabase)
        InitializeComponent()
        _Directory = directory
    End Sub

    ''' <summary>
    ''' Shows the contact; editPermissions edits its permissions (True when it changed them).
    ''' </summary>
    Public Async Function InitialiseAsync(contact As Contact, editPermissions As Func(Of ContactView, PermissionsList, Boolean)) As Task
        Title = If(contact.Reference = 0, "New Contact", contact.Name)
        Await View.InitialiseAsync(_Directory, contact, editPermissions)
    End Function

    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        If Await View.SaveAsync() Then Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

End Class

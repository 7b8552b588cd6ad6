Imports System.Windows

''' <summary>
''' Edits the directory's and the Myriad permissions given, in place: the caller passes copies
''' and keeps them when DialogResult is True (OK).
''' </summary>
Partial Public Class EditMyriadPermissionsWindow

    Public Property DirectoryPermissions As DirectoryPermissions
    Public Property MyriadPermissions As MyriadPermissions

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        DataContext = Me
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        DialogResult = True
    End Sub

End Class

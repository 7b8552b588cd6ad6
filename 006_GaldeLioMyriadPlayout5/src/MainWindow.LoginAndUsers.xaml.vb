' Handles the main window's login, logout and user-management actions by handing each one to the
' application object or its directory database. The two login entry points differ only in the
' reason value they pass. Logout asks for confirmation first, and only when a user is logged in.
' User management opens a contact list dialog whose open events lead to a contact window.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports GaldeLio.Directory5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo

Partial Class MainWindow

    Private Async Sub LoginMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles LoginMenuItem.Click
        Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainMenuLogin, Nothing, False)
    End Sub

    Private Async Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
        Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainWindowButtonClick, Nothing, False)
    End Sub

    Private Async Sub LogoutMenu_Click(sender As Object, e As RoutedEventArgs) Handles LogoutMenu.Click
        ' Exits when nobody is logged in or the answer is No; No is the default button, so
        ' pressing Enter cancels the logout.
        If _CurrentUser Is Nothing OrElse MessageBox.Show("Are you sure you want to Logout of Myriad Playout?" + vbCrLf + vbCrLf + "(This will not stop the audio playing, and the log will continue to play if it is already running)", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        Await My.Application.LogoutAsync(Application.LogoutReasonEnum.MainMenuLogout, True)
    End Sub

#Region "Settings Menu Edit Functions"

    Private Async Sub ChangePasswordAsync()
        Await My.Application.DirectoryDatabase.ChangePasswordAsync(Me)
    End Sub

    Private Async Sub DirectorySettingsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DirectorySettingsMenuItem.Click
        ' Hands the settings dialog this window's security-group permission editor as a callback,
        ' so permission editing can start from within that dialog.
        Await My.Application.DirectoryDatabase.ShowSettingsAsync(Me, AddressOf EditSecurityGroupPermissionsAsync)
    End Sub

    Private Async Sub UserManagementMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UserManagementMenuItem.Click
        Dim _Window As New ContactCollectionWindow(My.Application.DirectoryDatabase) With {.Owner = Me}
        ' Handlers are attached before initialising and showing the dialog, so events raised while
        ' it is open are caught; double-clicks and open requests both go to OnOpenContact.
        AddHandler _Window.ContactDoubleClicked, AddressOf OnOpenContact
        AddHandler _Window.OnCreateNewContact, AddressOf OnCreateNewContact
        AddHandler _Window.OpenContact, AddressOf OnOpenContact
        AddHandler _Window.OpenNewContact, AddressOf OnOpenNewContact
        Await _Window.InitialiseAsync()
        _Window.ShowDialog()
    End Sub

    Private Async Sub OnOpenContact(sender As Object, e As DirectoryEventArgs)
        ' The owner is the window that contains the sender, such as the contact list dialog,
        ' rather than the main window.
        Dim _ContactWindow As New ContactWindow(My.Application.DirectoryDatabase) With {.Owner = HelperWpf.FindParent(Of Window)(CType(sender, DependencyObject))}
        Dim _Contact As Contact = Await My.Application.DirectoryDatabase.ReadContactAsync(e.Contact.Reference, False)
        ' If the contact can't be read by its reference, the window is never shown.
        If _Contact Is Nothing Then Return
        Await _ContactWindow.InitialiseAsync(_Contact, AddressOf EditContactsPermissionHandler)
        _ContactWindow.Show()  'NOTE: Use of a modal here will cause the database to go out-of-scope whilst it is passed back to the calling window
    End Sub

#End Region

End Class

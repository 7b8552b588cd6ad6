''' <summary>
''' The user management window: the contacts, which the program opens in its ContactWindow when
''' it is asked to. The list is read again each time the window is activated, so that it shows
''' what was saved meanwhile.
''' </summary>
Partial Public Class ContactCollectionWindow

    Private ReadOnly _Directory As DirectoryDatabase

    ''' <summary>
    ''' A contact in the list was double-clicked.
    ''' </summary>
    Public Event ContactDoubleClicked(sender As Object, e As DirectoryEventArgs)
    ''' <summary>
    ''' Open was clicked, for the contact selected.
    ''' </summary>
    Public Event OpenContact(sender As Object, e As DirectoryEventArgs)
    ''' <summary>
    ''' New was clicked: a new contact (e.Contact is Nothing).
    ''' </summary>
    Public Event OnCreateNewContact(sender As Object, e As DirectoryEventArgs)
    ''' <summary>
    ''' Copy was clicked: a new contact with the group, permissions and settings of the one selected.
    ''' </summary>
    Public Event OpenNewContact(sender As Object, e As DirectoryEventArgs)

    Public Sub New(directory As DirectoryDatabase)
        InitializeComponent()
        _Directory = directory
    End Sub

    ''' <summary>
    ''' Lists the contacts: all of them for a user who manages contacts, else the user alone.
    ''' </summary>
    Public Async Function InitialiseAsync() As Task
        Dim canManage As Boolean = _Directory.CurrentUserCan(DirectoryPermissions.ManageContactsId)
        Dim currentReference As Integer = If(_Directory.CurrentUser?.Reference, -1)
        NewButton.IsEnabled = canManage
        CopyButton.IsEnabled = canManage
        Dim contacts As List(Of Contact) = Await _Directory.ReadContactsAsync(False)
        ContactsList.ItemsSource = contacts.Where(Function(c) canManage OrElse c.Reference = currentReference).ToList()
    End Function

    Private Async Sub Window_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Await InitialiseAsync()
    End Sub

    Private Sub ContactsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ContactsList.MouseDoubleClick
        If ContactsList.SelectedItem IsNot Nothing Then RaiseEvent ContactDoubleClicked(ContactsList, New DirectoryEventArgs(ContactsList.SelectedItem))
    End Sub

    Private Sub OpenButton_Click(sender As Object, e As RoutedEventArgs) Handles OpenButton.Click
        If ContactsList.SelectedItem IsNot Nothing Then RaiseEvent OpenContact(OpenButton, New DirectoryEventArgs(ContactsList.SelectedItem))
    End Sub

    Private Sub NewButton_Click(sender As Object, e As RoutedEventArgs) Handles NewButton.Click
        RaiseEvent OnCreateNewContact(NewButton, New DirectoryEventArgs(Nothing))
    End Sub

    Private Async Sub CopyButton_Click(sender As Object, e As RoutedEventArgs) Handles CopyButton.Click
        Dim selected As Contact = ContactsList.SelectedItem
        If selected Is Nothing Then Exit Sub
        Dim template As Contact = Await _Directory.ReadContactAsync(selected.Reference, False)
        If template Is Nothing Then Exit Sub
        Dim copy As New Contact
        template.CloneInto(copy)
        copy.Reference = 0
        copy.LoginName = ""
        copy.Name = ""
        RaiseEvent OpenNewContact(CopyButton, New DirectoryEventArgs(copy))
    End Sub

End Class

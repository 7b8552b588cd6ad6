''' <summary>
''' The directory's windows: login, password, settings, history and the database's location.
''' </summary>
Partial Public Class DirectoryDatabase

    ''' <summary>
    ''' Logs a user in. With attemptAutoLogin, the contact named as the Windows account is logged
    ''' in without asking; otherwise, or when there is none, the login window asks for a login name
    ''' (lastLoginName to start with) and password. False when the user cancels.
    ''' </summary>
    Public Async Function LoginAsync(owner As Window, attemptAutoLogin As Boolean, lastLoginName As String, silent As Boolean) As Task(Of Boolean)
        EnterMethod2(DebugMode)
        If attemptAutoLogin Then
            Dim contact As Contact = Await ReadContactAsync(Environment.UserName, silent)
            If contact IsNot Nothing AndAlso LoginContact(contact, silent) Then
                ExitMethod2(DebugMode, "logged in automatically")
                Return True
            End If
        End If
        Dim window As New LoginWindow(Me, lastLoginName)
        If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
        Dim loggedIn As Boolean = window.ShowDialog() = True
        ExitMethod2(DebugMode, loggedIn.ToString())
        Return loggedIn
    End Function

    ''' <summary>
    ''' Asks the user logged in for their password and a new one. True when it was changed.
    ''' </summary>
    Public Function ChangePasswordAsync(owner As Window) As Task(Of Boolean)
        If CurrentUser Is Nothing Then Return Task.FromResult(False)
        Dim window As New PasswordWindow(Me) With {.Owner = owner}
        Return Task.FromResult(window.ShowDialog().GetValueOrDefault())
    End Function

    ''' <summary>
    ''' The directory settings window, for a user allowed to edit them: the security groups, whose
    ''' permissions editPermissions edits. The groups added or edited are saved on OK.
    ''' </summary>
    Public Async Function ShowSettingsAsync(owner As Window, editPermissions As Func(Of DirectorySettingsWindow, SecurityGroupViewModel, Boolean)) As Task
        If Not CurrentUserCan(DirectoryPermissions.EditDirectorySettingsId) Then
            MessageBox.Show("You do not have permission to edit the directory settings.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Dim groups As List(Of SecurityGroupViewModel) = Await ReadSecurityGroupsAsync(False)
        Dim window As New DirectorySettingsWindow(groups, editPermissions) With {.Owner = owner}
        If window.ShowDialog() = True Then
            For Each group In groups.Where(Function(g) g.IsEdited)
                Await SaveSecurityGroupAsync(group, False)
            Next
        End If
    End Function

    ''' <summary>
    ''' Shows the latest events: everybody's for a user allowed to see them, else the user's own.
    ''' </summary>
    Public Async Function ShowHistoryAsync(owner As Window) As Task
        Dim contactReference As Integer = If(CurrentUserCan(DirectoryPermissions.ViewAllHistoryId), 0, If(CurrentUser?.Reference, -1))
        Dim window As New HistoryWindow With {.Owner = owner}
        window.EventsList.ItemsSource = Await ReadEventsAsync(contactReference, False)
        window.Show()
    End Function

    ''' <summary>
    ''' Asks for the name of the directory's database on the server. False when the user cancels.
    ''' </summary>
    Public Function ShowLocation(owner As Window) As Boolean
        Dim name As String = ""
        If Not GoodInputbox.Show(owner, "The name of the directory's database on the SQL Server:", name, DatabaseName, "Directory Database", Nothing) OrElse name.Trim() = "" Then Return False
        DatabaseName = name.Trim()
        Return True
    End Function

End Class

''' <summary>
''' A user of the directory, who logs in with LoginName and a password. Programs inherit it for
''' their own user (with its preferences and their permissions), filled by CloneInto.
''' </summary>
Public Class Contact

    ''' <summary>
    ''' The contact's number in the directory, 0 until saved.
    ''' </summary>
    Public Property Reference As Integer
    Public Property LoginName As String = ""
    Public Property Name As String = ""
    ''' <summary>
    ''' The security group whose permissions the contact has, 0 for none.
    ''' </summary>
    Public Property SecurityGroupReference As Integer
    ''' <summary>
    ''' An account of the system rather than of a person: its password is not changed from the menu.
    ''' </summary>
    Public Property IsSystemAccount As Boolean
    Public Property LoginCanChangePassword As Boolean = True
    ''' <summary>
    ''' The contact's own permissions, as read; once logged in (LoginContact), over those of its
    ''' security group.
    ''' </summary>
    Public Property Permissions As New PermissionsList

    ''' <summary>
    ''' Copies the contact's details into target, with a copy of its permissions.
    ''' </summary>
    Public Sub CloneInto(target As Contact)
        target.Reference = Reference
        target.LoginName = LoginName
        target.Name = Name
        target.SecurityGroupReference = SecurityGroupReference
        target.IsSystemAccount = IsSystemAccount
        target.LoginCanChangePassword = LoginCanChangePassword
        target.Permissions = New PermissionsList(Permissions)
    End Sub

End Class

''' <summary>
''' A user of the Myriad programs: the directory's contact (filled by Contact.CloneInto), with
''' the user's preferences (LoadUserPreferences) and Myriad permissions (FillMyriadPermissions).
''' </summary>
Public Class MyriadUser
    Inherits Contact

    Public Property Preferences As New Preferences

    ''' <summary>
    ''' The Myriad permissions of the contact's permissions, as FillMyriadPermissions read them.
    ''' </summary>
    Public Property MyriadPermissions As New MyriadPermissions

    ''' <summary>
    ''' Reads MyriadPermissions from the contact's permissions (those of the directory).
    ''' </summary>
    Public Sub FillMyriadPermissions()
        Dim result As New MyriadPermissions
        result.SyncMyriadPermissionsFromPermissions(Permissions)
        MyriadPermissions = result
    End Sub

End Class

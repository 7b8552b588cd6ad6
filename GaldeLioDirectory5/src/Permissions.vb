''' <summary>
''' Permission values by permission id: 0 for not allowed, 1 for allowed, or a number (such as
''' the start of a media range). Each program reads its own ids (DirectoryPermissions,
''' MyriadPermissions) and leaves the others as they are.
''' </summary>
Public Class PermissionsList
    Inherits Dictionary(Of Integer, Integer)

    Public Sub New()
    End Sub

    Public Sub New(permissions As PermissionsList)
        MyBase.New(permissions)
    End Sub

    ''' <summary>
    ''' True when the permission is there and not 0.
    ''' </summary>
    Public Function IsAllowed(permissionId As Integer) As Boolean
        Dim value As Integer
        Return TryGetValue(permissionId, value) AndAlso value <> 0
    End Function

End Class

''' <summary>
''' The directory's own permissions, edited as properties and kept in a PermissionsList.
''' </summary>
Public Class DirectoryPermissions

    Public Const ManageContactsId As Integer = 1001
    Public Const EditDirectorySettingsId As Integer = 1002
    Public Const ViewAllHistoryId As Integer = 1003

    ''' <summary>
    ''' Sees every contact in the user management window and adds contacts; without it, only oneself.
    ''' </summary>
    Public Property CanManageContacts As Boolean
    ''' <summary>
    ''' Opens the directory settings (the security groups).
    ''' </summary>
    Public Property CanEditDirectorySettings As Boolean
    ''' <summary>
    ''' Sees everybody's events in the history; without it, one's own.
    ''' </summary>
    Public Property CanViewAllHistory As Boolean

    Public Sub SyncFromPermissions(permissions As PermissionsList)
        CanManageContacts = permissions.IsAllowed(ManageContactsId)
        CanEditDirectorySettings = permissions.IsAllowed(EditDirectorySettingsId)
        CanViewAllHistory = permissions.IsAllowed(ViewAllHistoryId)
    End Sub

    Public Sub SyncToPermissions(permissions As PermissionsList)
        permissions(ManageContactsId) = If(CanManageContacts, 1, 0)
        permissions(EditDirectorySettingsId) = If(CanEditDirectorySettings, 1, 0)
        permissions(ViewAllHistoryId) = If(CanViewAllHistory, 1, 0)
    End Sub

End Class

''' <summary>
''' A permission that a program registers with the directory (RegisterApplicationPermissionInfosAsync).
''' </summary>
Public Class ApplicationPermissionInfo
    Public Property PermissionId As Integer
    ''' <summary>
    ''' The application area (SecurityLogging.ApplicationAreaEnum) it belongs to.
    ''' </summary>
    Public Property AppAreaId As Integer
    Public Property Description As String = ""
End Class

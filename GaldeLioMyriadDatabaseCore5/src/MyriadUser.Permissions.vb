''' <summary>
''' The Myriad programs' permissions, edited as properties and kept in the directory's
''' PermissionsList by id, as the directory keeps its own (DirectoryPermissions). The media
''' range's ids are numbers; the others are allowed (1) or not (0).
''' </summary>
Public Class MyriadPermissions

    Public Const CanEditApplicationSettingsId As Integer = 2101
    Public Const CanEditScheduleClocksId As Integer = 2102
    Public Const CanEditDatabaseSettingsId As Integer = 2103
    Public Const PersonalMediaRangeStartIdId As Integer = 2201
    Public Const PersonalMediaRangeEndIdId As Integer = 2202

    Public Class GeneralPermissions
        ''' <summary>
        ''' Opens the program's settings.
        ''' </summary>
        Public Property CanEditApplicationSettings As Boolean
        ''' <summary>
        ''' Opens the schedule's clocks for editing.
        ''' </summary>
        Public Property CanEditScheduleClocks As Boolean
        ''' <summary>
        ''' Changes the settings kept in the database (those of publishing too).
        ''' </summary>
        Public Property CanEditDatabaseSettings As Boolean
    End Class

    ''' <summary>
    ''' The user's personal media range, from PersonalMediaRangeStartId to
    ''' PersonalMediaRangeEndId, into which the user records; none while the start is 0.
    ''' </summary>
    Public Class MediaItemsPermissions
        Public Property PersonalMediaRangeStartId As Integer
        Public Property PersonalMediaRangeEndId As Integer
    End Class

    Public Property General As New GeneralPermissions
    Public Property MediaItems As New MediaItemsPermissions

    Public Sub SyncMyriadPermissionsFromPermissions(permissions As PermissionsList)
        General.CanEditApplicationSettings = permissions.IsAllowed(CanEditApplicationSettingsId)
        General.CanEditScheduleClocks = permissions.IsAllowed(CanEditScheduleClocksId)
        General.CanEditDatabaseSettings = permissions.IsAllowed(CanEditDatabaseSettingsId)
        MediaItems.PersonalMediaRangeStartId = If(permissions.ContainsKey(PersonalMediaRangeStartIdId), permissions(PersonalMediaRangeStartIdId), 0)
        MediaItems.PersonalMediaRangeEndId = If(permissions.ContainsKey(PersonalMediaRangeEndIdId), permissions(PersonalMediaRangeEndIdId), 0)
    End Sub

    Public Sub SyncMyriadPermissionsToPermissions(permissions As PermissionsList)
        permissions(CanEditApplicationSettingsId) = If(General.CanEditApplicationSettings, 1, 0)
        permissions(CanEditScheduleClocksId) = If(General.CanEditScheduleClocks, 1, 0)
        permissions(CanEditDatabaseSettingsId) = If(General.CanEditDatabaseSettings, 1, 0)
        permissions(PersonalMediaRangeStartIdId) = MediaItems.PersonalMediaRangeStartId
        permissions(PersonalMediaRangeEndIdId) = MediaItems.PersonalMediaRangeEndId
    End Sub

    ''' <summary>
    ''' The permissions, to be registered with the directory.
    ''' </summary>
    Public Shared Function GetAllPermissionIDs() As List(Of ApplicationPermissionInfo)
        Dim playout As Integer = SecurityLogging.ApplicationAreaEnum.MyriadPlayout
        Dim media As Integer = SecurityLogging.ApplicationAreaEnum.MediaWall
        Return New List(Of ApplicationPermissionInfo) From {
            New ApplicationPermissionInfo With {.PermissionId = CanEditApplicationSettingsId, .AppAreaId = playout, .Description = "Edit the application settings"},
            New ApplicationPermissionInfo With {.PermissionId = CanEditScheduleClocksId, .AppAreaId = playout, .Description = "Edit the schedule clocks"},
            New ApplicationPermissionInfo With {.PermissionId = CanEditDatabaseSettingsId, .AppAreaId = playout, .Description = "Edit the database settings"},
            New ApplicationPermissionInfo With {.PermissionId = PersonalMediaRangeStartIdId, .AppAreaId = media, .Description = "First media id of the personal range"},
            New ApplicationPermissionInfo With {.PermissionId = PersonalMediaRangeEndIdId, .AppAreaId = media, .Description = "Last media id of the personal range"}}
    End Function

End Class

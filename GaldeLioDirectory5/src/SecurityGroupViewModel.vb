''' <summary>
''' A security group as the directory settings window edits it.
''' </summary>
Public Class SecurityGroupViewModel

    ''' <summary>
    ''' The group's number in the directory, 0 until saved.
    ''' </summary>
    Public Property Reference As Integer
    Public Property Name As String = ""
    Public Property GroupPermissions As New PermissionsList
    ''' <summary>
    ''' Changed since read, so saved when the window is closed with OK.
    ''' </summary>
    Public Property IsEdited As Boolean

End Class

''' <summary>
''' A device of the media engine (a recorder) and its status.
''' </summary>
Public MustInherit Class MediaDeviceBase

    Public Enum StatusBaseEnum
        Idle = 0
    End Enum

    Public Property Status As StatusBaseEnum = StatusBaseEnum.Idle

End Class

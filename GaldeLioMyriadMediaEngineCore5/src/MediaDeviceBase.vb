''' <summary>
''' A device of the media engine (a recorder): its number, what it makes and its status.
''' </summary>
Public MustInherit Class MediaDeviceBase

    ''' <summary>
    ''' NotEnabled is the name 006's recorder commands give an idle (empty) device.
    ''' </summary>
    Public Enum StatusBaseEnum
        Idle = 0
        Recording = 1
        Paused = 2
        WaitingForLevel = 3
        NotEnabled = Idle
    End Enum

    ''' <summary>
    ''' The same states, under the name the playout program also uses for them.
    ''' </summary>
    Public Enum StatusEnum
        Idle = StatusBaseEnum.Idle
        Recording = StatusBaseEnum.Recording
        Paused = StatusBaseEnum.Paused
        WaitingForLevel = StatusBaseEnum.WaitingForLevel
    End Enum

    Protected Sub New(reference As Integer)
        Me.Reference = reference
    End Sub

    ''' <summary>
    ''' The device's number in the engine, from 1.
    ''' </summary>
    Public ReadOnly Property Reference As Integer

    Public Property Status As StatusBaseEnum = StatusBaseEnum.Idle

    Public Function GetStatus() As StatusBaseEnum
        Return Status
    End Function

    ''' <summary>
    ''' The content type of the items the device makes.
    ''' </summary>
    Public Property DeviceContentType As MediaItem.ContentTypesEnum = MediaItem.ContentTypesEnum.MusicTrak

    ''' <summary>
    ''' The id of the item the device is working on, 0 for none.
    ''' </summary>
    Public MustOverride ReadOnly Property MediaId As Integer

End Class

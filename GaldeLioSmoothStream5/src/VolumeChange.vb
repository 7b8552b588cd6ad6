''' <summary>
''' A volume ramp on a player: from the volume in force at StartTime to ToVolume over Duration.
''' StartTime is a played position of the item. A change whose Reference matches an existing one
''' replaces it.
''' </summary>
<DataContract>
Public Class VolumeChange

    ''' <summary>
    ''' Identifies the change on its player (the reason it was made, as a number).
    ''' </summary>
    <DataMember> Public Property Reference As Integer

    <DataMember> Public Property StartTime As TimeSpan

    <DataMember> Public Property Duration As TimeSpan

    <DataMember> Public Property ToVolume As Single

    ''' <summary>
    ''' When the volume falls to this level during the ramp the player says so once; -1 for never.
    ''' </summary>
    <DataMember> Public Property NotifyVolume As Single = -1

    ''' <summary>
    ''' The player closes its item when the ramp is complete (a fade out).
    ''' </summary>
    <DataMember> Public Property CloseWhenComplete As Boolean

End Class

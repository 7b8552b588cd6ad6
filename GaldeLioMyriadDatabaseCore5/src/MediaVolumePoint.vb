''' <summary>
''' A change of volume in an item as it plays (LogItem.VolumePoints).
''' </summary>
Public Class MediaVolumePoint

End Class

''' <summary>
''' The media engine's devices (its recorders), keyed by their reference (1 to NumberDevices).
''' </summary>
Public Class MediaDevices

    Public ReadOnly Property Devices As New Dictionary(Of Integer, MediaDeviceBase)

    Public ReadOnly Property NumberDevices As Integer
        Get
            Return Devices.Count
        End Get
    End Property

    Public Function GetAvailableDeviceCount(status As MediaDeviceBase.StatusBaseEnum) As Integer
        Return Devices.Values.Where(Function(d) d.Status = status).Count()
    End Function

    ''' <summary>
    ''' The first idle device; every device takes every content type.
    ''' </summary>
    Public Function GetAvailableDevice(contentType As MediaItem.ContentTypesEnum) As MediaDeviceBase
        Return Devices.Values.OrderBy(Function(d) d.Reference).FirstOrDefault(Function(d) d.Status = MediaDeviceBase.StatusBaseEnum.Idle)
    End Function

    ''' <summary>
    ''' The reference of GetAvailableDevice's device; 0 when there is none.
    ''' </summary>
    Public Function GetAvailableDeviceIndex(contentType As MediaItem.ContentTypesEnum) As Integer
        Return If(GetAvailableDevice(contentType)?.Reference, 0)
    End Function

    ''' <summary>
    ''' The reference of the first device (other than the ignoreDevice) in that status working on
    ''' the item; 0 when there is none.
    ''' </summary>
    Public Function GetDeviceIndexByMediaId(mediaId As Integer, ignoreDevice As MediaDeviceBase, status As MediaDeviceBase.StatusBaseEnum) As Integer
        Return If(Devices.Values.FirstOrDefault(Function(d) d IsNot ignoreDevice AndAlso d.Status = status AndAlso d.MediaId = mediaId)?.Reference, 0)
    End Function

End Class

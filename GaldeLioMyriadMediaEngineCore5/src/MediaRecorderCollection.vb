''' <summary>
''' The media engine's recorders. The engine host creates none.
''' </summary>
Public Class MediaRecorderCollection

    Public ReadOnly Property Recorders As New List(Of MediaDeviceBase)

    Public ReadOnly Property NumberDevices As Integer
        Get
            Return Recorders.Count
        End Get
    End Property

    Public Function GetAvailableDeviceCount(status As MediaDeviceBase.StatusBaseEnum) As Integer
        Return Recorders.Where(Function(r) r.Status = status).Count()
    End Function

End Class

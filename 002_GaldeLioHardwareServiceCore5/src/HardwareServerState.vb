''' <summary>
''' The state of the service for its administrators (HardwareServer.AdminQueryStateObject).
''' </summary>
Public Class HardwareServerState

    Public Property StartTime As Date
    Public Property Devices As List(Of DeviceBase)
    Public Property Clients As List(Of ClientConnectionInfo)
    Public Property ServerEvents As List(Of HardwareServerLogEntry)

End Class

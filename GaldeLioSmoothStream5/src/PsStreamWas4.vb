''' <summary>
''' Device numbers of the Windows Audio Session (WAS) players, as the legacy wave API knows them.
''' </summary>
Public NotInheritable Class PsStreamWas4

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The wave-out device id of render endpoint number wasDevice (Smx5.SmxDeviceEnumerator's
    ''' RenderDevices, from 0); -1 when there is no such endpoint or it has no wave id.
    ''' </summary>
    Public Shared Function FindMatchingWaveOutDeviceWas(wasDevice As Short) As Integer
        Dim devices = Smx5.SmxDeviceEnumerator.RenderDevices
        If devices Is Nothing OrElse wasDevice < 0 OrElse wasDevice >= devices.Count Then Return -1
        Return devices(wasDevice).WaveDeviceId
    End Function

End Class

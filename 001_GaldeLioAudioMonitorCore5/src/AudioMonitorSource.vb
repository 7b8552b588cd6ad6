''' <summary>
''' Where the monitored audio comes from: a local line-in device, another computer's monitor
''' sharing its levels over TCP, or a source of an external mixer.
''' </summary>
Public Class AudioMonitorSource

    ''' <summary>
    ''' LocalAudioDevice is the zero value, the fallback for a missing or unknown type in the XML.
    ''' </summary>
    Public Enum SourceTypeEnum
        LocalAudioDevice = 0
        RemoteTcp
        ExternalMixer
    End Enum

    Public Property SourceType As SourceTypeEnum = SourceTypeEnum.LocalAudioDevice

    Public Property LineInDeviceId As Integer = -1

    Public Property RemoteTcpAddress As String = "MyOtherPc"

    Public Property RemoteTcpPort As Integer = 6991

    Public Property ExternalMixerSourceReference As String = ""

End Class

' Holds what the enumerator learns about an audio endpoint. SmxAudioFormat is a read-only value of
' sample rate, bit depth and channel count, and SmxDeviceInfo is the device record that carries
' it. SmxDeviceInfo's constructor, SetFormat and IsDefault setter are Friend, so code outside the
' assembly can only read device records.
Imports GaldeLio.Smx5.COM

<DebuggerDisplay("{Frequency}Hz, {BitsPerSample}-bit, {Channels}")> _
Public Structure SmxAudioFormat

    Private _Frequency As Integer
    Public ReadOnly Property Frequency As Integer
        Get
            Return _Frequency
        End Get
    End Property
    Private _BitsPerSample As Integer
    Public ReadOnly Property BitsPerSample As Integer
        Get
            Return _BitsPerSample
        End Get
    End Property
    Private _Channels As SmxDeviceInfo.ChannelsEnum
    Public ReadOnly Property Channels As SmxDeviceInfo.ChannelsEnum
        Get
            Return _Channels
        End Get
    End Property

    ''' <summary>
    ''' The channel count arrives as SmxTypes.SmxChannelsEnum and is cast by value to ChannelsEnum;
    ''' a count with no named member, such as 6, is kept as its number.
    ''' </summary>
    Public Sub New(audioFrequency As Integer, bitsPerSample As Integer, audioChannels As SmxTypes.SmxChannelsEnum)
        _Frequency = audioFrequency
        _BitsPerSample = bitsPerSample
        _Channels = CType(audioChannels, SmxDeviceInfo.ChannelsEnum)
    End Sub

End Structure

<DebuggerDisplay("{Name} ({Type}), WaveID: {WaveDeviceId}, {SmxOutputCount} Smx Devices")> _
Public Class SmxDeviceInfo

    ''' <summary>
    ''' Names only 1 and 2; other channel counts are held as unnamed values.
    ''' </summary>
    Public Enum ChannelsEnum
        Mono = 1
        Stereo = 2
    End Enum

    Private _Type As Smx.DeviceTypeEnum
    Public ReadOnly Property Type As Smx.DeviceTypeEnum
        Get
            Return _Type
        End Get
    End Property
    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Private _SmxOutputCount As UInteger
    Public ReadOnly Property SmxOutputCount As UInteger
        Get
            Return _SmxOutputCount
        End Get
    End Property

    Private _ID As String
    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property
    ''' <summary>
    ''' The -1 initialisers on this field and on _Index are overwritten by the constructor; the
    ''' enumerator itself passes -1 when there is no wave ID or enumeration index.
    ''' </summary>
    Private _WaveDeviceId As Short = -1
    Public ReadOnly Property WaveDeviceId As Short
        Get
            Return _WaveDeviceId
        End Get
    End Property
    Private _Index As Integer = -1
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property
    Private _isDefault As Boolean
    ''' <summary>
    ''' Set by the enumerator after sorting, by comparing ID with the default endpoint's ID.
    ''' </summary>
    Public Property IsDefault As Boolean
        Get
            Return _isDefault
        End Get
        Friend Set(value As Boolean)
            _isDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the values as given, and the enumerator passes the ID and name already trimmed. The
    ''' format is not set here and must follow through SetFormat.
    ''' </summary>
    Friend Sub New(deviceGuid As String, deviceName As String, deviceType As Smx.DeviceTypeEnum, numSmxOutputs As UInteger, index As Integer, waveDeviceIndex As Short)
        _ID = deviceGuid
        _Name = deviceName
        _Type = deviceType
        _SmxOutputCount = numSmxOutputs
        _Index = index
        _WaveDeviceId = waveDeviceIndex
    End Sub

    ''' <summary>
    ''' Holds the structure's default value until SetFormat is called; the enumerator calls it right
    ''' after construction.
    ''' </summary>
    Private _format As SmxAudioFormat
    Friend Sub SetFormat(devFormat As SmxAudioFormat)
        _format = devFormat
    End Sub
    Public ReadOnly Property Format As SmxAudioFormat
        Get
            Return _format
        End Get
    End Property

End Class

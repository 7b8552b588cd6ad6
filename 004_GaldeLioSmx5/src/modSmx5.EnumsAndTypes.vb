' Declares the audio source kinds, channel-pair choices, end-of-playback reasons and the
' fixed-layout wave format and sample structures shared with native code.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class SmxTypes

    ''' <summary>
    ''' OpenSource checks LineIn to keep the native sample rate and AudioFile to read a duration;
    ''' Description gives display text.
    ''' </summary>
    Public Enum AudioSourceTypeEnum
        <Description("Audio File")> AudioFile = 1
        <Description("Audio Stream")> AudioStream = 2
        <Description("Audio Line-In")> LineIn = 3
    End Enum

    ''' <summary>
    ''' Value n selects channels 2n+1 and 2n+2, so Channels05x06 = 2 covers channels 5 and 6.
    ''' </summary>
    Public Enum SmxChannelsEnum
        <Description("1-2")> Channels01x02 = 0
        <Description("3-4")> Channels03x04 = 1
        <Description("5-6")> Channels05x06 = 2
        <Description("7-8")> Channels07x08 = 3
        <Description("9-10")> Channels09x10 = 4
        <Description("11-12")> Channels11x12 = 5
        <Description("13-14")> Channels13x14 = 6
        <Description("15-16")> Channels15x16 = 7
    End Enum

    Public Enum AudioEndReachedReasonEnum
        None = 0

        EndOfSource = 1
        SourceError = 2
        FromCloseMethod = 3
        RenderDeviceError = 4
        MaxDuration = 5
        SessionDeviceRemoval = 6
        SessionServerShutdown = 7
        SessionFormatChanged = 8
        SessionSessionLogoff = 9
        SessionSessionDisconnected = 10
        SessionExclusiveModeOverride = 11
        Starvation = 12
        DeviceRemoved = 13
        DeviceInvalidated = 14
    End Enum


    ''' <summary>
    ''' Pack 2 keeps the size at 18 bytes (2+2+4+4+2+2+2), matching the native layout; default
    ''' packing would pad it to 20.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure WAVEFORMATEX
        Public wFormatTag As UShort
        Public nChannels As UShort
        Public nSamplesPerSec As UInt32
        Public nAvgBytesPerSec As UInt32
        Public nBlockAlign As UShort
        Public wBitsPerSample As UShort
        Public cbSize As UShort
    End Structure

    <StructLayout(LayoutKind.Explicit)>
    Friend Structure WAVEFORMATEXTENSIBLE
        ''' <summary>
        ''' The three UShort fields share offset 18 as a union right after the 18-byte WAVEFORMATEX;
        ''' the mask follows at 20 and the GUID at 24.
        ''' </summary>
        <FieldOffset(0)> Public Format As WAVEFORMATEX
        <FieldOffset(0 + 18)> Public wValidBitsPerSample As UShort
        <FieldOffset(0 + 18)> Public wSamplesPerBlock As UShort
        <FieldOffset(0 + 18)> Public wReserved As UShort
        <FieldOffset(0 + 18 + 2)> Public dwChannelMask As UInt32
        <FieldOffset(0 + 18 + 2 + 4)> Public SubFormat As Guid
    End Structure

    ''' <summary>
    ''' One 32-bit stereo frame: Left overlays the low 16 bits and Right the high 16, so on
    ''' little-endian hardware 0x00020001 gives Left 1 and Right 2.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure Sample32
        Public Sub New(ByVal value As Integer)
            Me.Sample = value
        End Sub
        <FieldOffset(0)> Public Sample As Integer
        <FieldOffset(0)> Public Left As Short
        <FieldOffset(2)> Public Right As Short
    End Structure

    Friend Structure SMX5Peak
        Public Sub New(time As TimeSpan, left As Short, right As Short, loopIndex As Integer)
            Timestamp = time
            PeakLeft = left
            PeakRight = right
            Me.LoopIndex = loopIndex
        End Sub

        Public Timestamp As TimeSpan
        Public PeakLeft As Short
        Public PeakRight As Short
        Public LoopIndex As Integer
    End Structure

End Class

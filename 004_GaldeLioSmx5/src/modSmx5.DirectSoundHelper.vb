' Declares the managed form of a DirectSound device description record used with the
' device-property enumerations.
Imports System.Runtime.InteropServices

Partial Public Class SmxTypes

#Region "DIRECT SOUND DEVICE STRUCTURES"

    Friend Structure DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA
        Public [Type] As SmxTypes.DIRECTSOUNDDEVICE_TYPE
        Public DataFlow As SmxTypes.DIRECTSOUNDDEVICE_DATAFLOW
        Public DeviceId As Guid
        ''' <summary>
        ''' The three text fields stay raw native pointers and must be read with Marshal calls.
        ''' </summary>
        <MarshalAs(UnmanagedType.SysInt)> Public Description As IntPtr
        <MarshalAs(UnmanagedType.SysInt)> Public [Module] As IntPtr
        <MarshalAs(UnmanagedType.SysInt)> Public [Interface] As IntPtr
        Public WaveDeviceId As UInteger
    End Structure

#End Region

End Class

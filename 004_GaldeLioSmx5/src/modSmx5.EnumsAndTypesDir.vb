' Declares DirectSound device enumerations: device kind, data direction, and the property ids of
' the DirectSound device property set.
Partial Public Class SmxTypes

    ''' <summary>
    ''' No explicit values, so Emulated is 0, VXD 1 and WDM 2; these must keep the native order.
    ''' </summary>
    Friend Enum DIRECTSOUNDDEVICE_TYPE
        DIRECTSOUNDDEVICE_TYPE_EMULATED
        DIRECTSOUNDDEVICE_TYPE_VXD
        DIRECTSOUNDDEVICE_TYPE_WDM
    End Enum

    ''' <summary>
    ''' Render is 0 and Capture is 1.
    ''' </summary>
    Friend Enum DIRECTSOUNDDEVICE_DATAFLOW
        DIRECTSOUNDDEVICE_DATAFLOW_RENDER
        DIRECTSOUNDDEVICE_DATAFLOW_CAPTURE
    End Enum

    Friend Enum DSPROPERTY_DIRECTSOUNDDEVICE
        ''' <summary>
        ''' unsupported (use DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION instead)
        ''' </summary>
        DSPROPERTY_DIRECTSOUNDDEVICE_WAVEDEVICEMAPPING_A = 1
        ''' <summary>
        ''' unsupported (use DSPROPERTY_DIRECTSOUNDDEVICE_ENUMERATE instead)
        ''' </summary>
        DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_1 = 2
        ''' <summary>
        ''' unsupported (use DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION instead)
        ''' </summary>
        DSPROPERTY_DIRECTSOUNDDEVICE_ENUMERATE_1 = 3
        ''' <summary>
        ''' unsupported (use DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION instead)
        ''' </summary>
        DSPROPERTY_DIRECTSOUNDDEVICE_WAVEDEVICEMAPPING_W = 4
        ''' <summary>
        ''' Ids 5 to 8 are the ones not marked unsupported; the A and W forms are the ANSI and
        ''' wide-character variants.
        ''' </summary>
        DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_A = 5
        DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_W = 6
        DSPROPERTY_DIRECTSOUNDDEVICE_ENUMERATE_A = 7
        DSPROPERTY_DIRECTSOUNDDEVICE_ENUMERATE_W = 8
    End Enum

End Class

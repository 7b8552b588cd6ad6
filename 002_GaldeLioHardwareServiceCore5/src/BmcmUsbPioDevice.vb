Imports System.Runtime.Serialization

''' <summary>
''' A bmcm USB-PIO digital I/O module, driven through LIBAD4: lines 1 to 8 are inputs (channel 1),
''' lines 9 to 16 outputs (channel 2). DeviceIdOrSerial is the n of its name "USB-PIO:n".
''' </summary>
<DataContract>
Public Class BmcmUsbPioDevice
    Inherits DeviceBase

    Private Const InputChannel As Integer = 1
    Private Const OutputChannel As Integer = 2

    Private mHandle As Integer = -1
    Private mLastOutputs As Integer = -1

    <DataMember> Public Property DeviceIdOrSerial As Integer

    Public Sub New()
        MyBase.New()
        Me.Description = "bmcm USB-PIO Device"
        ' The inputs are active-low, so a 0 bit reads as on; the outputs are not.
        AddLines(8, HardwareLineTypeEnum.Input, True, "Input Line")
        AddLines(8, HardwareLineTypeEnum.Output, False, "Output Line")
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BmcmUsbPio
        End Get
    End Property

    Public Overrides Function Open() As Boolean
        ___BRDebug.EnterMethod()
        CanFlash = True
        CanPulse = True
        mLastOutputs = -1
        mHandle = LIBAD4.LIBAD.ad_open($"USB-PIO:{DeviceIdOrSerial}")
        ___BRDebug.ExitMethod("Handle " & mHandle)
        Return mHandle >= 0
    End Function

    Public Overrides Sub Close()
        If mHandle >= 0 Then LIBAD4.LIBAD.ad_close(mHandle)
        mHandle = -1
    End Sub

    Public Overrides Sub ReadInputs()
        Dim data As Integer
        ' A non-zero result from ad_digital_in leaves the input lines as they were.
        If mHandle >= 0 AndAlso LIBAD4.LIBAD.ad_digital_in(mHandle, InputChannel, data) = 0 Then SetInputBits(1, data)
    End Sub

    ''' <summary>
    ''' Writes the outputs when their bits changed.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        ' With 8 input lines, InputLineCount + 1 is 9, the first output line.
        Dim data As Integer = GetOutputBits(InputLineCount + 1)
        If mHandle < 0 OrElse data = mLastOutputs Then Exit Sub
        ' mLastOutputs changes only when the write succeeds, so a failed write is tried again on
        ' the next poll.
        If LIBAD4.LIBAD.ad_digital_out(mHandle, OutputChannel, data) = 0 Then mLastOutputs = data
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return New XElement("additionalParameters", New XElement("deviceIdOrSerial", DeviceIdOrSerial))
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        ' A missing node or element returns False, and TryParse leaves DeviceIdOrSerial at 0.
        Return Integer.TryParse(node?.Element("deviceIdOrSerial")?.Value, DeviceIdOrSerial)
    End Function

End Class

Imports System.Runtime.Serialization

''' <summary>
''' An Advantech DAQNavi digital I/O card. Its input lines come first, 8 to a port, then its output
''' lines, 8 to a port. DeviceHandle is the card's device number; DaqNaviDevices holds its open
''' controls.
''' </summary>
<DataContract>
Public Class DAQNaviDevice
    Inherits DeviceBase

    Private mLastOutputs As New Dictionary(Of Integer, Byte)

    Public Sub New()
        MyBase.New()
        Me.Description = "Advantech DAQNavi Device"
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AdvantechDAQNavi
        End Get
    End Property

    ''' <summary>
    ''' The controls are opened by DaqNaviDevices.InitialiseDevices; True when the input control is.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        CanFlash = True
        CanPulse = True
        mLastOutputs = New Dictionary(Of Integer, Byte)
        Return DaqNaviDevices.GetInputDevicePresent(DeviceHandle) = AvailabilityEnum.Enabled
    End Function

    Public Overrides Sub Close()
    End Sub

    Public Overrides Sub ReadInputs()
        For port As Integer = 0 To (InputLineCount - 1) \ 8
            Dim data As Byte
            If DaqNaviDevices.Read(DeviceHandle, port, data) = 0 Then SetInputBits(port * 8 + 1, data)
        Next
    End Sub

    ''' <summary>
    ''' Writes each output port whose bits changed.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        For port As Integer = 0 To (OutputLineCount - 1) \ 8
            Dim data As Byte = GetOutputBits(InputLineCount + port * 8 + 1)
            Dim last As Byte
            If mLastOutputs.TryGetValue(port, last) AndAlso last = data Then Continue For
            If DaqNaviDevices.Write(DeviceHandle, port, data) = 0 Then mLastOutputs(port) = data
        Next
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return New XElement("additionalParameters")
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Return True
    End Function

End Class

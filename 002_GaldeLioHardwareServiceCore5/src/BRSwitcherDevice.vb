Imports System.Runtime.Serialization
Imports BRSwitcher

''' <summary>
''' The BR switcher: 8 output lines, written to the switcher through its library (SwitcherApi).
''' </summary>
<DataContract>
Public Class BRSwitcherDevice
    Inherits DeviceBase

    Private mLastOutputs As Integer = -1

    <DataMember> Public Property SerialNumber As String = ""
    <DataMember> Public Property SwitcherType As SwitcherType

    Public Sub New()
        MyBase.New()
        Me.Description = "BR Switcher"
        AddLines(8, HardwareLineTypeEnum.Output, False, "Output Line")
    End Sub

    Public Sub SetType(type As SwitcherType)
        SwitcherType = type
        ' Keeps Description in step with the type, so it reads "BR Switcher " followed by the
        ' type's name.
        Description = "BR Switcher " & type.ToString()
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BrSwitcher
        End Get
    End Property

    Public Overrides Function Open() As Boolean
        CanFlash = True
        CanPulse = True
        mLastOutputs = -1
        Return SwitcherApi.Device IsNot Nothing
    End Function

    Public Overrides Sub Close()
    End Sub

    Public Overrides Sub ReadInputs()
    End Sub

    ''' <summary>
    ''' Writes the outputs when their bits changed.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        ' The bits are computed before the early exit, so pulses still expire and flashes still
        ' advance when no device is present.
        Dim data As Integer = GetOutputBits(1)
        If data = mLastOutputs OrElse SwitcherApi.Device Is Nothing Then Exit Sub
        SwitcherApi.Device.SetOutputs(data)
        mLastOutputs = data
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return New XElement("additionalParameters",
                            New XElement("serialNumber", New XCData(SerialNumber)),
                            New XElement("switcherType", CInt(SwitcherType)))
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False
        SerialNumber = If(node.Element("serialNumber")?.Value, "")
        Dim typeNumber As Integer
        ' A missing or unparseable switcherType leaves the current type as it is, while a missing
        ' serialNumber becomes "".
        If Integer.TryParse(node.Element("switcherType")?.Value, typeNumber) Then SwitcherType = CType(typeNumber, SwitcherType)
        Return True
    End Function

End Class

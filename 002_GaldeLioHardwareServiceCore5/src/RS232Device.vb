Imports System.IO.Ports
Imports System.Runtime.Serialization

''' <summary>
''' A serial port used for its control lines: inputs 1 to 3 are CTS, DSR and CD, outputs 4 and 5
''' are RTS and DTR.
''' </summary>
<DataContract>
Public Class RS232Device
    Inherits DeviceBase

    ''' <summary>
    ''' Nothing while the port is closed or after a failed Open; every other method then returns
    ''' without touching hardware.
    ''' </summary>
    Private _SerialPort As SerialPort

    <DataMember> Public Property PortName As String = ""

    Public Sub New()
        MyBase.New()
        Me.Description = "RS232 Device"
        AddLines(3, HardwareLineTypeEnum.Input, False, "Input Line")
        AddLines(2, HardwareLineTypeEnum.Output, False, "Output Line")
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.RS232
        End Get
    End Property

    Public Overrides Function Open() As Boolean
        ___BRDebug.EnterMethod()
        ' These are set before the port is opened, so they hold even when opening fails.
        CanFlash = True
        CanPulse = True
        Try
            ' Only the port name is set and the data settings keep their SerialPort defaults; this
            ' class uses only the control lines.
            _SerialPort = New SerialPort(PortName)
            _SerialPort.Open()
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            ' Clearing the field makes a port that failed to open count as closed, so Open returns
            ' False.
            _SerialPort = Nothing
        End Try
        ___BRDebug.ExitMethod()
        Return _SerialPort IsNot Nothing
    End Function

    Public Overrides Sub Close()
        If _SerialPort Is Nothing Then Exit Sub
        Try
            _SerialPort.Close()
        Catch ex As Exception
            ___BRDebug.Append("Error closing device: " & ex.Message)
        End Try
        ' Cleared even when Close throws, so the device always counts as closed afterwards.
        _SerialPort = Nothing
    End Sub

    Public Overrides Sub ReadInputs()
        If _SerialPort Is Nothing Then Exit Sub
        Try
            SetInputBits(1, -CInt(_SerialPort.CtsHolding) Or (-CInt(_SerialPort.DsrHolding) << 1) Or (-CInt(_SerialPort.CDHolding) << 2))
        Catch ex As Exception
            ___BRDebug.Append("Error reading " & PortName & ": " & ex.Message, DebugMode.Maximum)
        End Try
    End Sub

    Public Overrides Sub WriteOutputs()
        Dim bits As Byte = GetOutputBits(InputLineCount + 1)
        If _SerialPort Is Nothing Then Exit Sub
        Try
            ' A pin is written only when it differs from the wanted state.
            If _SerialPort.RtsEnable <> ((bits And 1) <> 0) Then _SerialPort.RtsEnable = (bits And 1) <> 0
            If _SerialPort.DtrEnable <> ((bits And 2) <> 0) Then _SerialPort.DtrEnable = (bits And 2) <> 0
        Catch ex As Exception
            ___BRDebug.Append("Error writing " & PortName & ": " & ex.Message, DebugMode.Maximum)
        End Try
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return New XElement("additionalParameters", New XElement("portName", New XCData(PortName)))
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        ' A missing node or portName element returns False and leaves PortName unchanged.
        If node?.Element("portName") Is Nothing Then Return False
        PortName = node.Element("portName").Value
        Return True
    End Function

End Class

Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Sends its 255 output lines to an AEQ unit as virtual GPIs: each change is one UDP datagram of
''' 10 bytes, "AEQ_RUN:" then the line number (1 to 255) then 1 for on or 0 for off, the format
''' that <see cref="ReceiveAEQVirtualGPO"/> reads. Address and port are settings.
''' </summary>
<DataContract>
Public Class SendAEQVirtualGPI
    Inherits DeviceBase2

    Private _udpClient As UdpClient

    <DataMember> Public Property Address As String = ""
    <DataMember> Public Property Port As Integer = Hardware.DefaultAeqPort

    Public Sub New()
        MyBase.New()
        Me.Description = "Send To AEQ Virtual GPI"
        AddLines(255, HardwareLineTypeEnum.Output, False, "Output Line")
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AeqSendGpi
        End Get
    End Property

    Public Overrides Function Open() As Boolean
        ___BRDebug.EnterMethod()
        CanFlash = True
        CanPulse = True
        Try
            _udpClient = New UdpClient()
            _udpClient.Connect(Net.IPAddress.Parse(Address), Port)
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            _udpClient = Nothing
        End Try
        ___BRDebug.ExitMethod()
        Return _udpClient IsNot Nothing
    End Function

    Public Overrides Sub Close()
        _udpClient?.Close()
        _udpClient = Nothing
    End Sub

    Public Overrides Sub ReadInputs()
    End Sub

    ''' <summary>
    ''' Sends each line whose on state changed since the last poll.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        For Each theLine In Lines
            Dim isOn As Boolean = UpdateOutputLine(theLine)
            If isOn = theLine.WasOn OrElse _udpClient Is Nothing Then Continue For
            Dim datagram As Byte() = Encoding.ASCII.GetBytes(Hardware.AeqCommand).Concat({CByte(theLine.LineIndex), CByte(If(isOn, 1, 0))}).ToArray()
            Try
                _udpClient.Send(datagram, datagram.Length)
            Catch ex As Exception
                ___BRDebug.Append("Error sending to AEQ " & Address & ": " & ex.Message)
            End Try
        Next
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return New XElement("additionalParameters", New XElement("address", Address), New XElement("port", Port))
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False
        Address = If(node.Element("address")?.Value, "")
        Dim portNumber As Integer
        If Integer.TryParse(node.Element("port")?.Value, portNumber) Then Port = portNumber
        Return True
    End Function

End Class

' Drives an eight-relay board over a serial port or over UDP, chosen by KMTronicDeviceType, and
' exposes each relay as an output line. Open must succeed before ReadInputs or WriteOutputs,
' because both use the serial port or UDP client it creates. After each Open, ReadInputs queries
' the board once to seed the line states and mLastState. WriteOutputs then turns each line's state
' into an eight-bit relay mask and sends it only when it differs from mLastState. Line changes go
' through ChangeLineState and surface through GetEvents, and the connection settings round-trip
' through the additionalParameters XML.
Imports System.Runtime.Serialization
Imports System.IO.Ports
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Linq
Imports System.Drawing

<DataContract()> _
<DebuggerDisplay("Type:{KMTronicDeviceType}")> _
Public Class KMTronicDevice

    Inherits DeviceBase

    Enum DeviceTypeEnum
        USB
        LAN
    End Enum

    <DataMember()> _
    Public Property KMTronicDeviceType As DeviceTypeEnum = DeviceTypeEnum.USB

    <DataMember()> _
    Public Property PortName As String = ""

    ''' <summary>
    ''' This default is used until configuration supplies another address; OpenLan parses it with
    ''' IPAddress.Parse.
    ''' </summary>
    <DataMember()> _
    Public Property LanIPAddress As String = "10.1.100.101"

    ''' <summary>
    ''' Local port the UDP client binds to in OpenLan; LanUdpDestinationPort is the port it sends
    ''' to.
    ''' </summary>
    <DataMember()> _
    Public Property LanUdpSourcePort As Integer = 12345

    <DataMember()> _
    Public Property LanUdpDestinationPort As Integer = 12345

    Private Const PAYLOAD_INDEX As Integer = 2

    ''' <summary>
    ''' Open creates only one of these two, depending on KMTronicDeviceType; the other stays
    ''' Nothing.
    ''' </summary>
    Private _SerialPort As SerialPort
    Private _UdpClient As UdpClient

    Public Sub New()
        MyBase.New()

        ___BRDebug.EnterMethod()

        Me.Description = "KMTronic Device"

        ' With no input lines, output lines start at index 0 of Lines, so each
        ' Lines(InputLineCount + i - 1) below addresses relay i.
        Me.InputLineCount = 0
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 8
        Me.ExtraOutputLineCount = 0

        ' Add output lines
        Dim NewLine As Line

        For i As Integer = 1 To Me.OutputLineCount
            NewLine = New Line()
            With NewLine
                .LineType = HardwareLineTypeEnum.Output
                .ActiveLow = False
                .Available = True
                .Color = Color.FromArgb(97, 132, 62).ToArgb()
                .Description = "Output Line " & i
                ' LineIndex runs from 1 to 8, matching the relay numbers and bit i-1 of the relay
                ' mask.
                .LineIndex = i
            End With
            Me.Lines.Add(NewLine)
        Next

        ___BRDebug.ExitMethod()
    End Sub

    <DataMember()> _
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.KMTronic
        End Get
    End Property

    Public Overrides Sub Close()

        ___BRDebug.EnterMethod()

        ' Only the connection of the current type is closed, so changing KMTronicDeviceType
        ' between Open and Close leaves the other connection open.
        Select Case KMTronicDeviceType
            Case DeviceTypeEnum.USB
                CloseUsb()
            Case DeviceTypeEnum.LAN
                CloseLan()
        End Select

        ___BRDebug.ExitMethod()
    End Sub

    Private Sub CloseLan()

        Try
            ' If Open never created the client, Close throws a null reference that the empty catch
            ' absorbs, and the Finally check skips Dispose.
            _UdpClient.Close()
        Catch ex As Exception
            ' ignore
        Finally
            If (_UdpClient IsNot Nothing) Then
                _UdpClient.Dispose()
            End If
        End Try
    End Sub

    Private Sub CloseUsb()

        ___BRDebug.EnterMethod()

        ' Errors from Close are logged, and Dispose still runs in the Finally block.
        If _SerialPort IsNot Nothing Then
            Try
                _SerialPort.Close()
            Catch ex As Exception
                ___BRDebug.Append("Error closing device: " & ex.Message)
            Finally
                _SerialPort.Dispose()
            End Try
        End If

        ___BRDebug.ExitMethod()

    End Sub

    Public Overrides Function Open() As Boolean

        ___BRDebug.EnterMethod()

        Dim result = False

        CanFlash = True
        CanPulse = True
        ' Clearing the flag makes the next ReadInputs query the board, so line states and
        ' mLastState match the relays after every reopen.
        HaveReadOutputStates = False

        Select Case KMTronicDeviceType
            Case DeviceTypeEnum.USB
                result = OpenUsb()
            Case DeviceTypeEnum.LAN
                result = OpenLan()
        End Select

        ___BRDebug.ExitMethod()

        Return result

    End Function

    Private mLanRemoteEndPoint As IPEndPoint

    Private Function OpenLan() As Boolean

        Dim result As Boolean = False

        Try
            ' A malformed address makes IPAddress.Parse throw, and a local port already in use
            ' makes the UdpClient constructor throw. Either way OpenLan returns False, though the
            ' endpoint may already be assigned.
            mLanRemoteEndPoint = New IPEndPoint(IPAddress.Parse(LanIPAddress), LanUdpDestinationPort)
            _UdpClient = New UdpClient(LanUdpSourcePort)
            result = True
        Catch ex As Exception
            ' ignore
        End Try

        Return result
    End Function

    Private Function OpenUsb() As Boolean
        Dim RetVal As Boolean

        ___BRDebug.EnterMethod()

        Try
            _SerialPort = New SerialPort()

            With _SerialPort
                ' The port uses 9600 baud, 8 data bits, no parity and one stop bit. The 50 ms
                ' timeouts keep a silent board from blocking a read or a write for long.
                .BaudRate = 9600
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
            End With

            ' Open Serial Acess
            _SerialPort.PortName = PortName
            _SerialPort.ReadTimeout = 50
            _SerialPort.WriteTimeout = 50
            _SerialPort.Open()
            RetVal = True

        Catch ex As Exception
            ' A failure, such as an unknown or busy port name, is logged and reported as False,
            ' and _SerialPort stays created but closed.
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            RetVal = False
        End Try

        ___BRDebug.ExitMethod()

        Return RetVal
    End Function

    ''' <summary>
    ''' Note: This works in conjunction with the same function of DeviceBase
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

        ' Previous values move into WasOn and PreviousState only when the new reading differs, so
        ' repeated calls with the same values keep a pending change visible to GetEvents.
        Dim result = False

        If theLine IsNot Nothing Then
            With theLine
                If nowIsOn <> .IsOn Or newState <> .State Then
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    result = True
                End If
            End With
        End If

        Return result
    End Function

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim result = New XElement("additionalParameters")

        With result
            ' deviceType is written as its number (0 for USB, 1 for LAN), which [Enum].TryParse
            ' reads back. The strings are wrapped in CDATA so any characters survive.
            .Add(
                New XElement("deviceType", CInt(KMTronicDeviceType)),
                New XElement("portName", New XCData(PortName)),
                New XElement("lanIpAddress", New XCData(LanIPAddress)),
                New XElement("lanUdpSourcePort", LanUdpSourcePort),
                New XElement("lanUdpDestinationPort", LanUdpDestinationPort)
                )
        End With
        Return result
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean

        ' A missing node returns False before anything is logged.
        If node Is Nothing Then
            Return False
        End If

        ___BRDebug.EnterMethod()

        Dim result As Boolean

        Try

            Dim newType As DeviceTypeEnum
            ' A missing element makes ElementAtOrDefault return Nothing and .Value throw, so the
            ' catch returns False. Settings assigned before the missing one keep their new values.
            If [Enum].TryParse(Of DeviceTypeEnum)(node.Descendants(XName.Get("deviceType", "")).ElementAtOrDefault(0).Value, newType) Then
                KMTronicDeviceType = newType
            End If
            PortName = node.Descendants(XName.Get("portName", "")).ElementAtOrDefault(0).Value
            LanIPAddress = node.Descendants(XName.Get("lanIpAddress", "")).ElementAtOrDefault(0).Value
            ' The element text converts to Integer implicitly, so non-numeric text throws and also
            ' ends in False.
            LanUdpSourcePort = node.Descendants(XName.Get("lanUdpSourcePort", "")).ElementAtOrDefault(0).Value
            LanUdpDestinationPort = node.Descendants(XName.Get("lanUdpDestinationPort", "")).ElementAtOrDefault(0).Value
            result = True

        Catch ex As Exception

            result = False

        End Try

        ___BRDebug.ExitMethod()

        Return result

    End Function

    Public Overrides Function GetEvents() As System.Collections.Generic.List(Of HardwareEvent)

        Dim result As New List(Of HardwareEvent)

        For Each l In Lines.Select(Function(x) x)
            If l.IsOn <> l.WasOn Or l.State <> l.PreviousState Then
                ' Those two have changed. Create a new event
                result.Add(New HardwareEvent(Me, l, Me.ServerInfo))
            End If
        Next
        Return result
    End Function

    Public Overrides Sub ReadInputs()

        ' The board is queried only until one query completes. After that, ReadInputs does nothing
        ' until Open clears the flag again.
        If Not HaveReadOutputStates Then
            Select Case KMTronicDeviceType
                Case DeviceTypeEnum.USB
                    ' Fetch the initial output state
                    'Send to this command to get ouputs state:
                    'FF 09 00
                    Dim TxBuffer As Byte() = New Byte() {&HFF, &H9, &H0}
                    Try
                        _SerialPort.Write(TxBuffer, 0, TxBuffer.Length)

                        Dim RxBuffer As Byte() = New Byte(7) {}
                        ' The reply is one byte per relay, and a nonzero byte means on. The
                        ' bytes may arrive over several reads. If a read times out it throws,
                        ' the flag below is not set, and the query is repeated.
                        Dim bytesRead As Integer = _SerialPort.Read(RxBuffer, 0, 8)
                        Do While bytesRead < 8
                            bytesRead += _SerialPort.Read(RxBuffer, bytesRead, 8 - bytesRead)
                        Loop

                        If bytesRead = 8 Then
                            ' outputs
                            Dim newState As Byte = 0
                            For i As Integer = 1 To OutputLineCount
                                Dim aLine = Lines(InputLineCount + i - 1)
                                Dim nowIsOn = (Not (RxBuffer(i - 1) = 0))

                                ' newstate
                                Dim hls As HardwareLineStateEnum = CType(If(nowIsOn, 1, 0), HardwareLineStateEnum)

                                ChangeLineState(aLine, nowIsOn, hls)
                                If nowIsOn Then
                                    ' Bit i-1 is set for each relay that reads on, so relays 1 and
                                    ' 3 on give 1 Or 4 = 5. This is the layout WriteOutputs
                                    ' builds, so no command is resent while the relays already
                                    ' match.
                                    newState = newState Or (2 ^ (i - 1))
                                End If
                            Next

                            mLastState = newState
                        End If
                        HaveReadOutputStates = True
                    Catch ex As Exception
                    End Try


                Case DeviceTypeEnum.LAN
                    Try

                        ' This ASCII text is the state query on the LAN branch, and the reply is
                        ' parsed as text below.
                        Dim sendData As [Byte]() = Encoding.ASCII.GetBytes("FF0000")

                        Dim udpReceiveBuffer As Byte()
                        Dim responseReceived As Boolean

                        ' reset zero
                        udpReceiveBuffer = Nothing

                        _UdpClient.Send(sendData, sendData.Length, mLanRemoteEndPoint)

                        ' wait for Response Received
                        _UdpClient.BeginReceive(Sub(ar As IAsyncResult)
                                                    Try
                                                        udpReceiveBuffer = _UdpClient.EndReceive(ar, mLanRemoteEndPoint)
                                                        responseReceived = True
                                                    Catch ex As Exception
                                                        ' ignore
                                                    End Try
                                                End Sub, Nothing)

                        ' wait here until we have a response
                        Dim sw = System.Diagnostics.Stopwatch.StartNew

                        ' Busy-waits for at most about 50 ms. If no reply arrives in time, the
                        ' flag is still set at the end of the Try, so the query is not repeated
                        ' and mLastState keeps its old value.
                        While True
                            If sw.ElapsedMilliseconds > 50 Then
                                Exit While
                            End If
                            If responseReceived Then
                                Exit While
                            End If
                        End While

                        If (responseReceived AndAlso (udpReceiveBuffer IsNot Nothing) AndAlso (udpReceiveBuffer.Length > 0)) Then
                            Dim newState As [Byte] = 0

                            ' always an 8 byte response
                            Dim payloadBuffer As Byte() = New [Byte](7) {}
                            ' Array.Copy throws if the reply is shorter than 8 bytes. The catch
                            ' then leaves HaveReadOutputStates False, so the query runs again on
                            ' the next call.
                            Array.Copy(udpReceiveBuffer, payloadBuffer, 8)
                            ' Get the actual payload
                            Dim payload As String = Encoding.ASCII.GetString(payloadBuffer)

                            For i As Integer = 1 To OutputLineCount
                                Dim aLine = Lines(InputLineCount + i - 1)

                                ' Each character converts to Boolean by Visual Basic string
                                ' conversion, so "0" gives False and "1" gives True. Any other
                                ' non-numeric character throws into the catch.
                                Dim nowIsOn As Boolean = payload.Substring(i - 1, 1)
                                Dim newHLState As HardwareLineStateEnum = CType(If(nowIsOn, 1, 0), HardwareLineStateEnum)

                                ChangeLineState(aLine, nowIsOn, newHLState)

                                If nowIsOn Then
                                    newState = newState Or (2 ^ (i - 1))
                                End If

                            Next

                            mLastState = newState

                        End If

                        HaveReadOutputStates = True
                    Catch ex As Exception
                    End Try

            End Select
        End If
    End Sub


    ''' <summary>
    ''' Relay mask last sent or read, where bit i-1 is relay i.
    ''' </summary>
    Private mLastState As Byte
    ''' <summary>
    ''' False after Open until ReadInputs finishes a state query.
    ''' </summary>
    Private HaveReadOutputStates As Boolean

    Public Overrides Sub WriteOutputs()
        Dim SetOutputBits As Boolean
        Dim newState As HardwareLineStateEnum

        Dim BitsToSet As Byte

        ' Builds the physical mask: Clear is off, Set is on, Flash follows FlashingNowOn, and
        ' Pulse stays on until PulseEnd passes.
        For i As Integer = 1 To OutputLineCount
            Dim aLine = Lines(InputLineCount + i - 1)
            SetOutputBits = False
            Select Case aLine.State
                Case HardwareLineStateEnum.Clear
                    SetOutputBits = False
                    newState = HardwareLineStateEnum.Clear

                Case HardwareLineStateEnum.Flash
                    SetOutputBits = FlashingNowOn
                    newState = HardwareLineStateEnum.Flash

                Case HardwareLineStateEnum.Pulse
                    Dim Now = Date.Now.Ticks
                    ' Once PulseEnd is reached, the pulse ends: its fields are cleared and the
                    ' line drops to Clear within this same pass.
                    If aLine.PulseEnd.Ticks - Now <= 0 Then
                        aLine.PulseDuration = TimeSpan.Zero
                        aLine.PulseEnd = Date.MinValue
                        newState = HardwareLineStateEnum.Clear
                        SetOutputBits = False
                    Else
                        SetOutputBits = True
                        newState = HardwareLineStateEnum.Pulse
                    End If

                Case HardwareLineStateEnum.Set
                    SetOutputBits = True
                    newState = HardwareLineStateEnum.[Set]
            End Select
            ' ActiveLow inverts the bit, so an ActiveLow line that should be off sets its bit. For
            ' example, relay 2 Set and relay 4 ActiveLow Clear give 2 Or 8 = 10.
            If SetOutputBits Then
                If Not aLine.ActiveLow Then
                    ' Set Output Bit i to 1 in the output bit array
                    BitsToSet = BitsToSet Or (2 ^ (i - 1))
                End If
            Else
                If aLine.ActiveLow Then
                    BitsToSet = BitsToSet Or (2 ^ (i - 1))
                End If
            End If

            ' The line records the logical on value, taken before the ActiveLow inversion.
            ChangeLineState(aLine, SetOutputBits, newState)

        Next

        ' Nothing is sent while the mask matches the last one, so an unchanged state sends no
        ' traffic on each cycle.
        If BitsToSet <> mLastState Then

            Select Case KMTronicDeviceType

                Case DeviceTypeEnum.USB
                    ' (FF 0A XX) where XX is the new state
                    Dim usbStateString = "FF0A + " & System.Convert.ToString(BitsToSet, 2)

                    ___BRDebug.Append("Writing '" & usbStateString & "' to KMTronic USB device")

                    ' The USB frame is the bytes FF and 0A followed by the mask; usbStateString
                    ' above only feeds the log.
                    Dim usbTxBuffer As Byte() = New Byte() {&HFF, &HA, BitsToSet}

                    Try
                        _SerialPort.Write(usbTxBuffer, 0, usbTxBuffer.Length)
                    Catch ex As Exception
                        ___BRDebug.Append("Error writing to KMTronic USB device: " & ex.Message)
                        ' Leaving here skips the mLastState update, so the same mask is retried on
                        ' the next call.
                        Exit Sub
                    End Try

                Case DeviceTypeEnum.LAN
                    ' The LAN command is ASCII text followed by the mask in two hex digits, so
                    ' mask 10 becomes "FFE00A".
                    Dim lanStateString = "FFE0" & BitsToSet.ToString("X2")
                    ___BRDebug.Append(String.Format("Writing '{0}' to KMTronic LAN device", lanStateString))
                    Dim sendData As [Byte]() = System.Text.Encoding.ASCII.GetBytes(lanStateString)
                    Try
                        _UdpClient.Send(sendData, sendData.Length, mLanRemoteEndPoint)
                    Catch ex As Exception
                        ' ignore
                    End Try

            End Select
        End If

        ' This updates even if the LAN send failed. A failed LAN send is then not repeated until
        ' the mask changes again.
        mLastState = BitsToSet

    End Sub

    Protected Friend Overrides Sub ResetInputLineStates()
        ' Only input lines are reset here; output lines have their own reset method below.
        For Each aLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            aLine.WasOn = aLine.IsOn
            aLine.PreviousState = aLine.State
        Next
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        For Each aLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
            aLine.WasOn = aLine.IsOn
            aLine.PreviousState = aLine.State
        Next
    End Sub

End Class

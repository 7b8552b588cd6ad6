Imports System.Runtime.Serialization

''' <summary>
''' A device of the service: its lines and how they are read and written. The service polls every
''' enabled device: ReadInputs, GetEvents, WriteOutputs, GetEvents again, then the line states are
''' reset so the same change is reported once. DeviceReference is the number clients address the
''' device by (the service device number).
''' </summary>
<DataContract>
<KnownType(GetType(VirtualNetworkDevice)), KnownType(GetType(JoystickDevice)), KnownType(GetType(KMTronicDevice))>
<KnownType(GetType(ReceiveAEQVirtualGPO)), KnownType(GetType(SendAEQVirtualGPI)), KnownType(GetType(RS232Device))>
<KnownType(GetType(DAQNaviDevice)), KnownType(GetType(BmcmUsbPioDevice)), KnownType(GetType(BRSwitcherDevice))>
Public MustInherit Class DeviceBase

#Region "Properties"

    <DataMember> Public Property Description As String = ""
    ''' <summary>
    ''' The number the device's driver knows it by, such as the DAQ board or joystick id.
    ''' </summary>
    <DataMember> Public Property DeviceHandle As Integer = -1
    <DataMember> Public Property DeviceReference As Integer
    <DataMember> Public Property Availability As AvailabilityEnum
    <DataMember> Public Property Lines As New List(Of Line)
    <DataMember> Public Property InputLineCount As Integer
    <DataMember> Public Property OutputLineCount As Integer
    <DataMember> Public Property ExtraInputLineCount As Integer
    <DataMember> Public Property ExtraOutputLineCount As Integer
    <DataMember> Public Property ServerInfo As ServerInfo
    <DataMember> Public Property HasSubscribers As Boolean
    <DataMember> Public Property CanFlash As Boolean
    <DataMember> Public Property CanPulse As Boolean

    ''' <summary>
    ''' Set by the configuration tools when the device's settings change; cleared when it is opened.
    ''' </summary>
    Public Property Modified As Boolean

    ''' <summary>
    ''' Whether flashing lines are on in this poll; the service sets it before each poll.
    ''' </summary>
    Public Property FlashingNowOn As Boolean

    Public MustOverride ReadOnly Property Type As HardwareDeviceTypeEnum

#End Region

#Region "Methods"

    Public MustOverride Function Open() As Boolean

    Public MustOverride Sub Close()

    Public MustOverride Sub ReadInputs()

    Public MustOverride Sub WriteOutputs()

    Public MustOverride Function GetAdditionalParametersXml() As XElement

    Public MustOverride Function SetAdditionalParametersXml(node As XElement) As Boolean

    ''' <summary>
    ''' An event for each line whose IsOn or State changed since the last reset.
    ''' </summary>
    Public Overridable Function GetEvents() As List(Of HardwareEvent)
        Return (From l In Lines Where l.IsOn <> l.WasOn OrElse l.State <> l.PreviousState Select New HardwareEvent(Me, l, Me.ServerInfo)).ToList()
    End Function

    ''' <summary>
    ''' Changes the line and keeps its previous values. Returns True only when IsOn or State
    ''' changed.
    ''' </summary>
    Public Overridable Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        If theLine Is Nothing OrElse (nowIsOn = theLine.IsOn AndAlso newState = theLine.State) Then Return False
        theLine.WasOn = theLine.IsOn
        theLine.PreviousState = theLine.State
        theLine.IsOn = nowIsOn
        theLine.State = newState
        Return True
    End Function

    Protected Friend Overridable Sub ResetInputLineStates()
        ResetLineStates(HardwareLineTypeEnum.Input)
    End Sub

    Protected Friend Overridable Sub ResetOutputLineStates()
        ResetLineStates(HardwareLineTypeEnum.Output)
    End Sub

    Private Sub ResetLineStates(lineType As HardwareLineTypeEnum)
        For Each theLine In Lines.Where(Function(l) (l.LineType And lineType) = lineType)
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
    End Sub

    ''' <summary>
    ''' Brings an output line up to date for this poll and returns whether it is on: Set is on,
    ''' Flash follows FlashingNowOn, Pulse is on until PulseEnd and then becomes Clear.
    ''' </summary>
    Protected Function UpdateOutputLine(theLine As Line) As Boolean
        Dim isOn As Boolean = False
        Dim newState As HardwareLineStateEnum = theLine.State
        Select Case theLine.State
            Case HardwareLineStateEnum.Set
                isOn = True
            Case HardwareLineStateEnum.Flash
                isOn = FlashingNowOn
            Case HardwareLineStateEnum.Pulse
                If theLine.PulseEnd > Date.Now Then
                    isOn = True
                Else
                    theLine.PulseDuration = TimeSpan.Zero
                    theLine.PulseEnd = Date.MinValue
                    newState = HardwareLineStateEnum.Clear
                End If
        End Select
        ChangeLineState(theLine, isOn, newState)
        Return isOn
    End Function

    ''' <summary>
    ''' The bits to write for output lines firstIndex to firstIndex + 7 (bit 0 is firstIndex); an
    ''' active-low line writes 0 when on.
    ''' </summary>
    Protected Function GetOutputBits(firstIndex As Integer) As Byte
        Dim bits As Byte = 0
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output AndAlso l.LineIndex >= firstIndex AndAlso l.LineIndex < firstIndex + 8)
            If UpdateOutputLine(theLine) Xor theLine.ActiveLow Then bits = bits Or CByte(1 << (theLine.LineIndex - firstIndex))
        Next
        Return bits
    End Function

    ''' <summary>
    ''' Sets input lines firstIndex to firstIndex + 7 from the bits read (bit 0 is firstIndex); an
    ''' active-low line is on when its bit is 0.
    ''' </summary>
    Protected Sub SetInputBits(firstIndex As Integer, bits As Integer)
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input AndAlso l.LineIndex >= firstIndex AndAlso l.LineIndex < firstIndex + 8)
            Dim isOn As Boolean = ((bits >> (theLine.LineIndex - firstIndex)) And 1) = 1 Xor theLine.ActiveLow
            ChangeLineState(theLine, isOn, If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
        Next
    End Sub

    ''' <summary>
    ''' Adds count input or output lines, numbered on from the last line, and counts them.
    ''' </summary>
    Protected Sub AddLines(count As Integer, lineType As HardwareLineTypeEnum, activeLow As Boolean, description As String)
        If lineType = HardwareLineTypeEnum.Input Then InputLineCount += count Else OutputLineCount += count
        For i As Integer = 1 To count
            Dim index As Integer = Lines.Count + 1
            Lines.Add(New Line With {.LineIndex = index, .LineType = lineType, .ActiveLow = activeLow, .Available = True,
                                     .Color = If(lineType = HardwareLineTypeEnum.Input, Drawing.Color.Green, Drawing.Color.Blue).ToArgb(),
                                     .Description = description & " " & i})
        Next
    End Sub

#End Region

End Class

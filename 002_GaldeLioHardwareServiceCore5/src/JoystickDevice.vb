' Reads a joystick through the Windows joyGetPosEx call and turns its buttons, point-of-view hat
' and axis extremes into on/off input lines; it drives no outputs and takes no extra parameters.
' ReadInputs fills each line through ChangeLineState, which moves the old IsOn and State into
' WasOn and PreviousState only when something changed. GetEvents then reports every line whose
' current and previous values differ, and ResetInputLineStates copies current values over previous
' ones so the same change is not reported twice.
Imports System.Runtime.Serialization
Imports Automation.BDaq
Imports System.IO.Ports
<DataContract()> _
Public Class JoystickDevice

    Inherits DeviceBase

    Public Sub New()
        MyBase.New()
        Me.Description = "Joystick Device"

        ' for now 
        Me.OutputLineCount = 0
        Me.ExtraOutputLineCount = 0
    End Sub

    ''' <summary>
    ''' Opening only clears the flash and pulse flags. No handle is acquired here, so ReadInputs
    ''' depends on DeviceHandle, which this class never assigns.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        CanFlash = False
        CanPulse = False

        Return True
    End Function

    Public Overrides Sub Close()
    End Sub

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

    Public Overrides Sub WriteOutputs()
    End Sub

    Public Overrides Sub ReadInputs()

        ' A negative handle means no joystick is bound, and every line keeps its previous value.
        If DeviceHandle < 0 Then
            Exit Sub
        End If

        Dim JoystickInfo As JOYINFOEX

        JoystickInfo.dwSize = 64
        JoystickInfo.dwFlags = &H4DB

        ' A nonzero return from joyGetPosEx is an error code, so the read is skipped and no line
        ' changes.
        If NativeMethods.joyGetPosEx(DeviceHandle, JoystickInfo) <> 0 Then
            Exit Sub
        End If

        ' The button mask becomes 32 bits, with bit 0 the lowest bit of dwButtons, so button 1
        ' maps to the first line. Lines beyond 32 have no button bit, which is why the loop exits
        ' early.
        Dim ButtonArray As New BitArray(New Integer() {JoystickInfo.dwButtons})
        Dim IsOn As Boolean
        Dim newState As HardwareLineStateEnum

        ' For Each IO lines
        For i As Integer = 1 To InputLineCount
            If i > 32 Then
                Exit For
            End If
            Dim aLine = Lines(i - 1)
            With aLine

                IsOn = ButtonArray(i - 1)

                ' ActiveLow inverts the reading, so a pressed button on an ActiveLow line reports
                ' off.
                If .ActiveLow Then
                    IsOn = Not IsOn
                End If

                newState = IIf(IsOn, HardwareLineStateEnum.[Set], HardwareLineStateEnum.Clear)

                ChangeLineState(aLine, IsOn, newState)

            End With
        Next

        ' Extra lines follow the button lines. The Case labels are absolute line numbers, so they
        ' line up with the hat and axis tests only when InputLineCount is 10; any other line
        ' number leaves IsOn false.
        For i As Integer = InputLineCount + 1 To InputLineCount + ExtraInputLineCount
            Dim aLine = Lines(i - 1)
            With aLine

                IsOn = False
                Select Case i
                    Case 11, 12, 13, 14
                        If JoystickInfo.dwPOV = Choose(i - InputLineCount, 0, 18000, 27000, 9000) Then
                            IsOn = True
                        End If

                    Case 15
                        ' Axis values run from 0 to 65535. 512 and 65023 each sit 512 from an end,
                        ' so every axis gives a low line and a high line that light only near full
                        ' deflection.
                        If JoystickInfo.dwRpos <= 512 Then
                            IsOn = True
                        End If
                    Case 16
                        If JoystickInfo.dwRpos >= 65023 Then
                            IsOn = True
                        End If
                    Case 17
                        If JoystickInfo.dwUpos <= 512 Then
                            IsOn = True
                        End If
                    Case 18
                        If JoystickInfo.dwUpos >= 65023 Then
                            IsOn = True
                        End If
                    Case 19
                        If JoystickInfo.dwYpos <= 512 Then
                            IsOn = True
                        End If
                    Case 20
                        If JoystickInfo.dwYpos >= 65023 Then
                            IsOn = True
                        End If

                    Case 21
                        If JoystickInfo.dwXpos <= 512 Then
                            IsOn = True
                        End If

                    Case 22
                        If JoystickInfo.dwXpos >= 65023 Then
                            IsOn = True
                        End If

                    Case 23
                    Case 24
                    Case 25
                    Case 26
                End Select

                If .ActiveLow Then
                    IsOn = Not IsOn
                End If

                newState = IIf(IsOn, HardwareLineStateEnum.[Set], HardwareLineStateEnum.Clear)

                ChangeLineState(aLine, IsOn, newState)

            End With
        Next

    End Sub

    Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.Joystick
        End Get
    End Property

    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Dim result = New XElement("additionalParameters")
        result.Add("")
        Return result
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As System.Xml.Linq.XElement) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every line, whatever its type, has its previous values overwritten, which ends any event
    ''' still pending in GetEvents.
    ''' </summary>
    Protected Friend Overrides Sub ResetInputLineStates()
        For Each aLine In Lines
            aLine.WasOn = aLine.IsOn
            aLine.PreviousState = aLine.State
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when the state actually changed. An unchanged reading leaves WasOn and
    ''' PreviousState alone, so the event stays pending until ResetInputLineStates runs.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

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

End Class

' Stand-in for the joystick functions of the Windows multimedia library (winmm.dll), which the
' Hardware Service calls to find joysticks and read them. It has only those calls, in managed code.
' It simulates one game pad: 10 buttons, a point-of-view hat and the X, Y, R and U axes, at rest
' (no button pressed, the hat and axes centred) until SetButton presses a button or SetPosition
' moves the hat or an axis, as a person would.

Imports System.Runtime.InteropServices

''' <summary>
''' What joyGetDevCapsW reports of a joystick.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure JOYCAPSW
    ''' <summary>
    ''' Which extra controls it has: 2 R axis, 4 U axis, 8 V axis, 16 point-of-view hat.
    ''' </summary>
    Public wCaps As Integer
    Public wNumButtons As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
    Public szPname As String
End Structure

''' <summary>
''' A joystick's position as joyGetPosEx reports it: one bit a pressed button, axes 0 to 65535,
''' the hat in hundredths of a degree (65535 when centred).
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure JOYINFOEX
    Public dwSize As Integer
    Public dwFlags As Integer
    Public dwXpos As Integer
    Public dwYpos As Integer
    Public dwZpos As Integer
    Public dwRpos As Integer
    Public dwUpos As Integer
    Public dwVpos As Integer
    Public dwButtons As Integer
    Public dwButtonNumber As Integer
    Public dwPOV As Integer
    Public dwReserved1 As Integer
    Public dwReserved2 As Integer
End Structure

Public NotInheritable Class NativeMethods

    Private Const NoError As Integer = 0
    Private Const BadParameter As Integer = 165
    Private Const Centre As Integer = 32767

    ''' <summary>
    ''' The pad's position as a person has left it.
    ''' </summary>
    Private Shared _Position As New JOYINFOEX With {.dwXpos = Centre, .dwYpos = Centre, .dwRpos = Centre, .dwUpos = Centre, .dwPOV = &HFFFF}

    ''' <summary>
    ''' Presses or releases the button (1 to 10).
    ''' </summary>
    Public Shared Sub SetButton(button As Integer, pressed As Boolean)
        If pressed Then
            _Position.dwButtons = _Position.dwButtons Or (1 << (button - 1))
        Else
            _Position.dwButtons = _Position.dwButtons And Not (1 << (button - 1))
        End If
    End Sub

    ''' <summary>
    ''' Moves the hat and axes: x, y, r and u 0 to 65535 (32767 centred), pov in hundredths of a
    ''' degree (65535 centred).
    ''' </summary>
    Public Shared Sub SetPosition(Optional x As Integer = Centre, Optional y As Integer = Centre, Optional r As Integer = Centre, Optional u As Integer = Centre, Optional pov As Integer = &HFFFF)
        _Position.dwXpos = x
        _Position.dwYpos = y
        _Position.dwRpos = r
        _Position.dwUpos = u
        _Position.dwPOV = pov
    End Sub

    Public Shared Function joyGetNumDevs() As Integer
        Return 1
    End Function

    Public Shared Function joyGetDevCapsW(uJoyID As Integer, ByRef caps As JOYCAPSW, cbjc As Integer) As Integer
        If uJoyID <> 0 Then Return BadParameter
        caps.wCaps = 2 Or 4 Or 16
        caps.wNumButtons = 10
        caps.szPname = "Joystick stand-in"
        Return NoError
    End Function

    Public Shared Function joyGetPosEx(uJoyID As Integer, ByRef info As JOYINFOEX) As Integer
        If uJoyID <> 0 Then Return BadParameter
        info.dwXpos = _Position.dwXpos
        info.dwYpos = _Position.dwYpos
        info.dwRpos = _Position.dwRpos
        info.dwUpos = _Position.dwUpos
        info.dwButtons = _Position.dwButtons
        info.dwPOV = _Position.dwPOV
        Return NoError
    End Function

End Class

' Stand-in for the Advantech DAQNavi .NET library (Automation.BDaq), which drives digital I/O
' cards through the vendor's driver. It has only the members the Hardware Service calls. It
' simulates one card, device 0, with one 8-bit digital input port and one 8-bit output port. The
' inputs are pulled up and each output, when on, pulls the input of the same number low, so port 0
' reads back as Not (what was written to port 0).

''' <summary>
''' The result of a port read or write.
''' </summary>
Public Enum ErrorCode
    Success = 0
    ''' <summary>
    ''' No device is selected, or the port does not exist.
    ''' </summary>
    ErrorFailed = &HE000FFFF
End Enum

Public Enum AccessMode
    ModeWriteWithReset
End Enum

''' <summary>
''' The device a control works on.
''' </summary>
Public Class DeviceInformation
    Public Property DeviceNumber As Integer = -1
    Public Property DeviceMode As AccessMode
    Public Property ModuleIndex As Integer
    Public Property Description As String = ""
End Class

''' <summary>
''' Lists the cards that are installed.
''' </summary>
Public NotInheritable Class BDaqEnumerator

    Public Delegate Function EnumDeviceDelegate(args As EnumDeviceArgs) As Boolean

    Public Class EnumDeviceArgs
        Public Property Description As String
        Public Property DeviceNumber As Integer
    End Class

    ''' <summary>
    ''' Calls the delegate for each card until it returns False.
    ''' </summary>
    Public Shared Sub EnumerateDevices(callback As EnumDeviceDelegate)
        callback(New EnumDeviceArgs With {.Description = SimulatedCard.Description, .DeviceNumber = 0})
    End Sub

End Class

''' <summary>
''' The simulated card's output port.
''' </summary>
Friend NotInheritable Class SimulatedCard
    Friend Const Description As String = "DAQ stand-in card,BID#0"
    Friend Shared OutputPort As Byte
End Class

''' <summary>
''' What the input and output controls share: the selected device and its ports.
''' </summary>
Public MustInherit Class DioCtrlBase
    Implements IDisposable

    Private _SelectedDevice As DeviceInformation

    ''' <summary>
    ''' Selecting device 0 opens the simulated card and fills in its description; any other
    ''' number leaves the control uninitialised.
    ''' </summary>
    Public Property SelectedDevice As DeviceInformation
        Get
            Return _SelectedDevice
        End Get
        Set(value As DeviceInformation)
            _SelectedDevice = value
            Initialized = value IsNot Nothing AndAlso value.DeviceNumber = 0
            If Initialized Then value.Description = SimulatedCard.Description
        End Set
    End Property

    Public Property Initialized As Boolean

    Public ReadOnly Property PortCount As Integer
        Get
            Return If(Initialized, 1, 0)
        End Get
    End Property

    Public Sub Cleanup()
        Initialized = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
    End Sub

    Protected Function IsPort(port As Integer) As Boolean
        Return Initialized AndAlso port >= 0 AndAlso port < PortCount
    End Function

End Class

Public Class InstantDiCtrl
    Inherits DioCtrlBase

    Public Function Read(port As Integer, ByRef data As Byte) As ErrorCode
        If Not IsPort(port) Then Return ErrorCode.ErrorFailed
        data = Not SimulatedCard.OutputPort
        Return ErrorCode.Success
    End Function

End Class

Public Class InstantDoCtrl
    Inherits DioCtrlBase

    Public Function Write(port As Integer, data As Byte) As ErrorCode
        If Not IsPort(port) Then Return ErrorCode.ErrorFailed
        SimulatedCard.OutputPort = data
        Return ErrorCode.Success
    End Function

End Class

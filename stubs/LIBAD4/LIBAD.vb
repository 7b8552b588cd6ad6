' Stand-in for bmcm's LIBAD4 library, through which the Hardware Service drives bmcm USB-PIO
' digital I/O modules. It has only the calls the service makes. It simulates one module,
' "USB-PIO:0". Channel 1 is an 8-bit input port whose lines are pulled up; channel 2 is an 8-bit
' output port, and each output that is on pulls the input of the same number low, so channel 1
' reads back as Not (what was written to channel 2).

''' <summary>
''' The LIBAD4 calls. A negative handle or a nonzero result is a failure.
''' </summary>
Public NotInheritable Class LIBAD

    Private Const ModuleName As String = "USB-PIO:0"
    Private Const ModuleHandle As Integer = 1
    Private Const InputChannel As Integer = 1
    Private Const OutputChannel As Integer = 2
    Private Const Failed As Integer = -1

    Private Shared _IsOpen As Boolean
    Private Shared _Outputs As Integer

    ''' <summary>
    ''' Opens a module by name, such as "USB-PIO:0"; -1 when there is no such module.
    ''' </summary>
    Public Shared Function ad_open(name As String) As Integer
        If Not String.Equals(name, ModuleName, StringComparison.OrdinalIgnoreCase) Then Return Failed
        _IsOpen = True
        Return ModuleHandle
    End Function

    Public Shared Function ad_close(handle As Integer) As Integer
        If handle <> ModuleHandle Then Return Failed
        _IsOpen = False
        Return 0
    End Function

    Public Shared Function ad_digital_in(handle As Integer, channel As Integer, ByRef data As Integer) As Integer
        If Not _IsOpen OrElse handle <> ModuleHandle OrElse channel <> InputChannel Then Return Failed
        data = (Not _Outputs) And &HFF
        Return 0
    End Function

    Public Shared Function ad_digital_out(handle As Integer, channel As Integer, data As Integer) As Integer
        If Not _IsOpen OrElse handle <> ModuleHandle OrElse channel <> OutputChannel Then Return Failed
        _Outputs = data And &HFF
        Return 0
    End Function

End Class

' Stand-in for PIEHid32Net, the library of PI Engineering's X-keys USB keypads, through which the
' playout (006's XkeysConnection) reads the keys and lights their lamps. It has only the calls the
' playout makes. It simulates one XK-80 keypad, 10 columns of 8 keys; SetKey presses and releases
' its keys, as a person would, and Lamp reads a key's lamp as the playout's output reports left it.

''' <summary>
''' Takes a keypad's input reports.
''' </summary>
Public Interface PIEDataHandler
    Sub HandlePIEHidData(data As Byte(), sourceDevice As PIEDevice, [error] As Integer)
End Interface

''' <summary>
''' Takes a keypad's errors.
''' </summary>
Public Interface PIEErrorHandler
    Sub HandlePIEHidError(sourceDevice As PIEDevice, [error] As Integer)
End Interface

''' <summary>
''' A keypad. Its input report is 3 bytes and then one byte for each column, bit n for row n.
''' </summary>
Public Class PIEDevice

    Private Shared ReadOnly _Keypad As New PIEDevice

    Private ReadOnly _Columns(9) As Byte
    Private ReadOnly _Lamps(159) As Byte
    Private _DataHandler As PIEDataHandler
    Private _IsOpen As Boolean
    Private _LastReport As Byte()

    Public ReadOnly Property Pid As Integer = &H441
    Public ReadOnly Property HidUsagePage As Integer = &HC
    Public ReadOnly Property WriteLength As Integer = 36
    Public ReadOnly Property ProductString As String = "XK-80 HID"

    ''' <summary>
    ''' A report equal to the one before is not handed on.
    ''' </summary>
    Public suppressDuplicateReports As Boolean

    ''' <summary>
    ''' No report is handed on while it is set.
    ''' </summary>
    Public callNever As Boolean = True

    ''' <summary>
    ''' The keypads attached: the one keypad.
    ''' </summary>
    Public Shared Function EnumeratePIE() As PIEDevice()
        Return {_Keypad}
    End Function

    ''' <summary>
    ''' Opens the keypad; 0 when it is open.
    ''' </summary>
    Public Function SetupInterface() As Integer
        _IsOpen = True
        Return 0
    End Function

    Public Sub CloseInterface()
        _IsOpen = False
    End Sub

    Public Sub SetDataCallback(handler As PIEDataHandler)
        _DataHandler = handler
    End Sub

    ''' <summary>
    ''' The stand-in has no errors to report.
    ''' </summary>
    Public Sub SetErrorCallback(handler As PIEErrorHandler)
    End Sub

    ''' <summary>
    ''' Writes an output report (the lamps); 0 when the keypad is open. Report 181 sets the lamp
    ''' data(2) (column * 8 + row, plus 80 for the second layer) to data(3) (0 off, 1 on, 2
    ''' flashing); report 182 sets the rows of every column of layer data(2) to the bits of data(3).
    ''' </summary>
    Public Function WriteData(data As Byte()) As Integer
        If Not _IsOpen Then Return 1
        If data(1) = 181 AndAlso data(2) < 160 Then _Lamps(data(2)) = data(3)
        If data(1) = 182 AndAlso data(2) < 2 Then
            For key As Integer = 0 To 79
                _Lamps(data(2) * 80 + key) = CByte((data(3) >> (key Mod 8)) And 1)
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The lamp of the key at the column and row, in the layer (0 or 1): 0 off, 1 on, 2 flashing.
    ''' </summary>
    Public Function Lamp(column As Integer, row As Integer, layer As Integer) As Integer
        Return _Lamps(layer * 80 + column * 8 + row)
    End Function

    ''' <summary>
    ''' Presses or releases the key at the column (0 to 9) and row (0 to 7): the keypad sends its
    ''' input report to the data handler.
    ''' </summary>
    Public Sub SetKey(column As Integer, row As Integer, pressed As Boolean)
        If pressed Then
            _Columns(column) = _Columns(column) Or CByte(1 << row)
        Else
            _Columns(column) = _Columns(column) And Not CByte(1 << row)
        End If
        Dim report(12) As Byte
        Array.Copy(_Columns, 0, report, 3, _Columns.Length)
        Dim isDuplicate As Boolean = suppressDuplicateReports AndAlso _LastReport IsNot Nothing AndAlso report.SequenceEqual(_LastReport)
        _LastReport = report
        If _IsOpen AndAlso Not callNever AndAlso Not isDuplicate Then _DataHandler?.HandlePIEHidData(report, Me, 0)
    End Sub

End Class

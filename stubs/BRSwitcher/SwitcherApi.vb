' Stand-in for the library of the BR switcher, a USB box of switched outputs that the Hardware
' Service drives. It has only the calls the service makes. It simulates one 8-output switcher;
' what is written to it can be read back from Outputs.

''' <summary>
''' The models of switcher.
''' </summary>
Public Enum SwitcherType
    Outputs8
End Enum

''' <summary>
''' One switcher.
''' </summary>
Public Class SwitcherDevice

    Public ReadOnly Property SerialNumber As String = "BRS-STANDIN-0001"
    Public ReadOnly Property Type As SwitcherType = SwitcherType.Outputs8

    ''' <summary>
    ''' The outputs that are on, output 1 in bit 0.
    ''' </summary>
    Public ReadOnly Property Outputs As Integer

    Public Sub SetOutputs(mask As Integer)
        _Outputs = mask And &HFF
    End Sub

End Class

''' <summary>
''' The library: it finds the switcher when first asked, and lets it go in CloseLibrary.
''' </summary>
Public NotInheritable Class SwitcherApi

    Private Shared _Device As SwitcherDevice

    ''' <summary>
    ''' The switcher that is plugged in; Nothing when there is none.
    ''' </summary>
    Public Shared ReadOnly Property Device As SwitcherDevice
        Get
            If _Device Is Nothing Then _Device = New SwitcherDevice
            Return _Device
        End Get
    End Property

    Public Shared Sub CloseLibrary()
        _Device = Nothing
    End Sub

End Class

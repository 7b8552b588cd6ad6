Imports System.Runtime.CompilerServices
Imports Automation.BDaq

''' <summary>
''' Whether the Advantech DAQNavi library can be used on this computer.
''' </summary>
Public NotInheritable Class DaqTester

    ''' <summary>
    ''' False when the library or its driver cannot be loaded.
    ''' </summary>
    Public Shared ReadOnly Property IsDaqAvailable As Boolean
        Get
            Try
                LoadDaqLibrary()
                Return True
            Catch ex As Exception
                ___BRDebug.Append("DAQNavi library not available: " & ex.Message)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Kept apart so that a missing library fails when this is called, inside the Try above.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub LoadDaqLibrary()
        BDaqEnumerator.EnumerateDevices(Function(args) False)
    End Sub

End Class

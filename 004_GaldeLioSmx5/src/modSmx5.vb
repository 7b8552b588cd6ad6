Imports System.Runtime.InteropServices
Imports GaldeLio.Smx5.COM

''' <summary>
''' Helpers shared by the player, the readers and the device enumerator, and the library's
''' terminate entry point.
''' </summary>
Public Module modSmx5

    ''' <summary>
    ''' Shuts the library down; the same as Smx.TerminateLibrary.
    ''' </summary>
    Public Function TerminateSmx5Library() As Integer
        Return Smx.TerminateLibrary()
    End Function

    ''' <summary>
    ''' Releases a COM object completely and clears the reference. Nothing, and objects that are not
    ''' COM objects, are only cleared.
    ''' </summary>
    Friend Sub FinalReleaseComObject(Of T)(ByRef obj As T, name As String)
        If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then
            Marshal.FinalReleaseComObject(obj)
            ___BRDebug.Append($"Released {name}", DebugMode.Maximum, DebugIndent.None)
        End If
        obj = Nothing
    End Sub

    ''' <summary>
    ''' The largest multiple of alignment that is not above value.
    ''' </summary>
    Friend Function AlignDownLong(value As Long, alignment As Long) As Long
        If alignment <= 0 Then Return value
        Return value - (value Mod alignment)
    End Function

    ''' <summary>
    ''' The number of whole frames that a time in 100 ns ticks takes at the sample rate.
    ''' </summary>
    Friend Function TicksToFrames(ticks As Long, sampleRate As UInt32, blockAlign As UShort) As Integer
        Return CInt(ticks * sampleRate \ TimeSpan.TicksPerSecond)
    End Function

    Friend Function ClampShort(value As Integer) As Short
        Return CShort(Math.Max(Short.MinValue, Math.Min(Short.MaxValue, value)))
    End Function

    ''' <summary>
    ''' Writes one 32-bit value into a property store under the key formatId/propertyId.
    ''' </summary>
    Friend Sub AddProperty(store As IPropertyStore, formatId As Guid, propertyId As Integer, type As VarEnum, value As Integer)
        Dim key As New PropertyKey(formatId, propertyId)
        Dim pv As New PropVariant With {.vt = CShort(type), .lVal = value}
        store.SetValue(key, pv)
    End Sub

End Module

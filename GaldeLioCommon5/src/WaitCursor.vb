Imports System.Windows.Input

''' <summary>
''' Shows the wait cursor over the application until it is disposed (Using New WaitCursor),
''' then restores the cursor it found.
''' </summary>
Public NotInheritable Class WaitCursor
    Implements IDisposable

    Private ReadOnly _PreviousCursor As Cursor

    Public Sub New()
        _PreviousCursor = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Private _DisableCursorOverride As Boolean
    ''' <summary>
    ''' True shows the cursor found at the start for a while (say, under a message box); False
    ''' shows the wait cursor again.
    ''' </summary>
    Public Property DisableCursorOverride As Boolean
        Get
            Return _DisableCursorOverride
        End Get
        Set(value As Boolean)
            _DisableCursorOverride = value
            Mouse.OverrideCursor = If(value, _PreviousCursor, Cursors.Wait)
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Mouse.OverrideCursor = _PreviousCursor
    End Sub

End Class

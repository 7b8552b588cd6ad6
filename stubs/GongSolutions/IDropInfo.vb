' Compile-only stand-in for gong-wpf-dragdrop's IDropInfo (the library is not served here):
' the members of a drag-and-drop operation that the drop handlers read and set.

''' <summary>
''' One drag over or drop on a drop target.
''' </summary>
Public Interface IDropInfo

    ''' <summary>The data being dragged.</summary>
    ReadOnly Property Data As Object

    ''' <summary>The element under the mouse.</summary>
    ReadOnly Property VisualTarget As UIElement

    ''' <summary>The effects the handler allows (copy, move, none).</summary>
    Property Effects As DragDropEffects

    ''' <summary>Set by a handler that leaves the event to others.</summary>
    Property NotHandled As Boolean

End Interface

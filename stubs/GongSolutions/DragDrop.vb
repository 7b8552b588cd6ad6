' Compile-only stand-in for gong-wpf-dragdrop's DragDrop class (the library is not served here):
' the attached properties XAML sets on a drop target. They only store their values; no drag or
' drop is wired to the handler.

''' <summary>
''' Attached properties: IsDropTarget marks an element as a drop target, DropHandler names the
''' IDropTarget that handles its drops.
''' </summary>
Public NotInheritable Class DragDrop

    Private Sub New()
    End Sub

    Public Shared ReadOnly IsDropTargetProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsDropTarget", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False))

    Public Shared Sub SetIsDropTarget(target As UIElement, value As Boolean)
        target.SetValue(IsDropTargetProperty, value)
    End Sub

    Public Shared ReadOnly DropHandlerProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DropHandler", GetType(IDropTarget), GetType(DragDrop))

    Public Shared Sub SetDropHandler(target As UIElement, value As IDropTarget)
        target.SetValue(DropHandlerProperty, value)
    End Sub

End Class

' Compile-only stand-in for Itenso ListViewLayout's GridViewColumnResizeBehavior (the library is not
' served here): the attached properties XAML sets on a ListView to have its columns resized. They only
' store their values; no column is resized.

''' <summary>
''' Which columns give way when a column of the list view is resized.
''' </summary>
Public Enum GridViewColumnResizeMode
    PreviousAndNext
End Enum

''' <summary>
''' Attached properties: IsEnabled turns column resizing on for a list view, ResizeMode says how.
''' </summary>
Public NotInheritable Class GridViewColumnResizeBehavior

    Private Sub New()
    End Sub

    Public Shared ReadOnly IsEnabledProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(GridViewColumnResizeBehavior), New PropertyMetadata(False))

    Public Shared Sub SetIsEnabled(element As DependencyObject, value As Boolean)
        element.SetValue(IsEnabledProperty, value)
    End Sub

    Public Shared ReadOnly ResizeModeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ResizeMode", GetType(GridViewColumnResizeMode), GetType(GridViewColumnResizeBehavior), New PropertyMetadata(GridViewColumnResizeMode.PreviousAndNext))

    Public Shared Sub SetResizeMode(element As DependencyObject, value As GridViewColumnResizeMode)
        element.SetValue(ResizeModeProperty, value)
    End Sub

End Class

' Compile-only stand-in for Itenso ListViewLayout's FixedColumn (the library is not served here):
' the attached width of a list-view column that keeps a fixed width. It only stores the value.

Public NotInheritable Class FixedColumn

    Private Sub New()
    End Sub

    Public Shared ReadOnly WidthProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Width", GetType(Double), GetType(FixedColumn), New PropertyMetadata(Double.NaN))

    Public Shared Sub SetWidth(column As DependencyObject, width As Double)
        column.SetValue(WidthProperty, width)
    End Sub

End Class

' Compile-only stand-in for the Xceed WPF toolkit's Xceed.Wpf.Toolkit.Core.Utilities.VisualTreeHelperEx
' (the toolkit is not served here): the one search in the visual tree that the parts call.

Namespace Core.Utilities

    Public NotInheritable Class VisualTreeHelperEx

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The nearest element of type T found going up the visual tree from element (element
        ''' itself included), or Nothing.
        ''' </summary>
        Public Shared Function FindAncestorByType(Of T As DependencyObject)(element As DependencyObject) As T
            Dim current As DependencyObject = element
            While current IsNot Nothing
                If TypeOf current Is T Then Return DirectCast(current, T)
                current = VisualTreeHelper.GetParent(current)
            End While
            Return Nothing
        End Function

    End Class

End Namespace

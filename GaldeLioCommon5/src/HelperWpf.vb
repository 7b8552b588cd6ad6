Imports System.Windows

''' <summary>
''' Placement helpers for WPF windows.
''' </summary>
Public Module HelperWpf

    ''' <summary>
    ''' Places the window so that it is centred over the element on screen.
    ''' </summary>
    Public Sub CenterOverElement(window As Window, element As FrameworkElement)
        If window Is Nothing OrElse element Is Nothing OrElse PresentationSource.FromVisual(element) Is Nothing Then Exit Sub

        Dim topLeft As Point = element.PointToScreen(New Point(0, 0))
        window.WindowStartupLocation = WindowStartupLocation.Manual
        window.Left = topLeft.X + (element.ActualWidth - window.Width) / 2
        window.Top = topLeft.Y + (element.ActualHeight - window.Height) / 2
    End Sub

    ''' <summary>
    ''' Places the window so that it is centred over the rectangle (screen coordinates).
    ''' </summary>
    Public Sub CenterOverRect(window As Window, x As Double, y As Double, width As Double, height As Double)
        If window Is Nothing Then Exit Sub

        window.WindowStartupLocation = WindowStartupLocation.Manual
        window.Left = x + (width - window.Width) / 2
        window.Top = y + (height - window.Height) / 2
    End Sub

    ''' <summary>
    ''' The application's open window of type T whose Tag is key (any of them for an empty key),
    ''' or Nothing.
    ''' </summary>
    Public Function GetExistingWindow(Of T As Window)(key As String) As T
        Return Application.Current.Windows.OfType(Of T)().FirstOrDefault(Function(w) key = "" OrElse key.Equals(w.Tag))
    End Function

End Module

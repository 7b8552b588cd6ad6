Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Helpers for WPF windows and elements.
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

    ''' <summary>
    ''' The nearest element of type T above the element in the visual tree, or Nothing.
    ''' </summary>
    Public Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent As DependencyObject = If(child Is Nothing, Nothing, VisualTreeHelper.GetParent(child))
        Do Until parent Is Nothing OrElse TypeOf parent Is T
            parent = VisualTreeHelper.GetParent(parent)
        Loop
        Return DirectCast(parent, T)
    End Function

    ''' <summary>
    ''' A message box that shows above every window, those that stay on top included.
    ''' </summary>
    Public NotInheritable Class TopMostMessageBox

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButton, image As MessageBoxImage) As MessageBoxResult
            Dim owner As New Window With {.Topmost = True, .ShowInTaskbar = False, .WindowStyle = WindowStyle.None, .Width = 0, .Height = 0,
                                          .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            owner.Show()
            Try
                Return MessageBox.Show(owner, text, caption, buttons, image)
            Finally
                owner.Close()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Raises CanExecuteChanged on every command the object holds in a property (Prism's
    ''' DelegateCommands, by their RaiseCanExecuteChanged), so the controls bound to them update.
    ''' </summary>
    Public Sub RaiseAllDelegateCommandCanExecutes(owner As Object)
        For Each commandProperty As Reflection.PropertyInfo In owner.GetType().GetProperties().Where(Function(p) GetType(ICommand).IsAssignableFrom(p.PropertyType) AndAlso p.GetIndexParameters().Length = 0)
            Dim command As Object = commandProperty.GetValue(owner)
            command?.GetType().GetMethod("RaiseCanExecuteChanged", Type.EmptyTypes)?.Invoke(command, Nothing)
        Next
    End Sub

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_SYSMENU As Integer = &H80000

    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongW" (hWnd As IntPtr, index As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongW" (hWnd As IntPtr, index As Integer, newLong As Integer) As Integer

    ''' <summary>
    ''' Takes the minimise, maximise and close boxes (the system menu) off the window's title bar.
    ''' </summary>
    Public Sub RemoveWindowControlBoxes(window As Window)
        Dim handle As IntPtr = New WindowInteropHelper(window).EnsureHandle()
        SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) And Not WS_SYSMENU)
    End Sub

    ''' <summary>
    ''' Lets the element draw its changes now, from within a long job on the UI thread.
    ''' </summary>
    Public Sub Refresh(element As UIElement)
        element.Dispatcher.Invoke(DispatcherPriority.Render, New Action(Sub()
                                                                        End Sub))
    End Sub

End Module

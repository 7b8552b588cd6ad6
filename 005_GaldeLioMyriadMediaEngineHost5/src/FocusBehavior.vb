' Defines the attached property FocusFirst. When it is set to True on a Control, a Loaded handler
' is added that moves keyboard focus to the first focusable element inside that control. The move
' is queued at ContextIdle priority so that it runs after higher-priority dispatcher work.
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class FocusBehavior
    Public Shared ReadOnly FocusFirstProperty As DependencyProperty = DependencyProperty.RegisterAttached("FocusFirst",
        GetType(Boolean), GetType(FocusBehavior), New PropertyMetadata(False,
        AddressOf OnFocusFirstPropertyChanged))

    ''' <summary>
    ''' The private constructor allows no instances; only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Get
    Public Shared Function GetFocusFirst(control As Control) As Boolean
        Return CBool(control.GetValue(FocusFirstProperty))
    End Function

    ' Set
    Public Shared Sub SetFocusFirst(control As Control, value As Boolean)
        control.SetValue(FocusFirstProperty, value)
    End Sub

    Private Shared Sub OnFocusFirstPropertyChanged(obj As DependencyObject, args As DependencyPropertyChangedEventArgs)
        Dim control As Control = TryCast(obj, Control)
        If control Is Nothing Then Return

        ' We only want to try and focus an element when it is first loaded
        If (args.NewValue IsNot Nothing) AndAlso TypeOf args.NewValue Is Boolean AndAlso CBool(args.NewValue) Then
            ' A new handler is added each time the value becomes True, and setting it back to
            ' False does not remove earlier handlers.
            AddHandler control.Loaded,
                Sub(sender As Object, e As RoutedEventArgs)
                    control.Dispatcher.Invoke(
                        Sub()
                            control.MoveFocus(New System.Windows.Input.TraversalRequest(
                                System.Windows.Input.FocusNavigationDirection.First))
                        End Sub,
                        System.Windows.Threading.DispatcherPriority.ContextIdle)
                End Sub
        End If
    End Sub
End Class

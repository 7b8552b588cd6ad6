' Stand-in for WPF's window classes under Mono, which has no WPF. The classes let a type with a
' field of a window type load, and a method that refers to the members below compile; a window
' can't be shown here, so those members throw.

Namespace System.Windows

    Public Class FrameworkElement
        Inherits DependencyObject
    End Class

    Public Class Window
        Inherits Controls.ContentControl

        Public Property Owner As Window
            Get
                Throw NoWpf()
            End Get
            Set(value As Window)
                Throw NoWpf()
            End Set
        End Property

        Public Function ShowDialog() As Boolean?
            Throw NoWpf()
        End Function

        Public Sub Close()
            Throw NoWpf()
        End Sub

        Public Shared Function GetWindow(dependencyObject As DependencyObject) As Window
            Throw NoWpf()
        End Function

        Private Shared Function NoWpf() As Exception
            Return New PlatformNotSupportedException("WPF windows can't be shown under Mono.")
        End Function

    End Class

End Namespace

Namespace System.Windows.Controls

    Public Class Control
        Inherits FrameworkElement
    End Class

    Public Class ContentControl
        Inherits Control
    End Class

    Public Class Panel
        Inherits FrameworkElement
    End Class

End Namespace

Namespace System.Windows.Markup

    Public Interface IStyleConnector
        Sub Connect(connectionId As Integer, target As Object)
    End Interface

End Namespace

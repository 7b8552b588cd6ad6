' Stand-in for WPF's Application under Mono: the members 006's Application and its command
' processor touch when it is created without a window (Run and resources are not here), and
' UserControl and ListBox, the bases of the views the processor's legacy commands name.

Namespace System.Windows

    Public Class Application
        Inherits Threading.DispatcherObject

        Public Shared ReadOnly Property Current As Application

        Public Sub New()
            _Current = Me
        End Sub

        Public Property MainWindow As Window
        Public ReadOnly Property Windows As New WindowCollection
        Public Event Startup As StartupEventHandler
        Public Event [Exit] As ExitEventHandler
        Public Event DispatcherUnhandledException As Threading.DispatcherUnhandledExceptionEventHandler

        Public Sub Shutdown()
            Shutdown(0)
        End Sub

        Public Sub Shutdown(exitCode As Integer)
            RaiseEvent Exit(Me, New ExitEventArgs With {.ApplicationExitCode = exitCode})
        End Sub

    End Class

    Public NotInheritable Class WindowCollection
        Inherits Collections.ObjectModel.Collection(Of Window)
        ' WPF's is non-generic: 006's For Each calls this one.
        Public Shadows Function GetEnumerator() As Collections.IEnumerator
            Return MyBase.GetEnumerator()
        End Function
    End Class

    Public Class StartupEventArgs
        Inherits EventArgs
        Public ReadOnly Property Args As String() = {}
    End Class

    Public Class ExitEventArgs
        Inherits EventArgs
        Public Property ApplicationExitCode As Integer
    End Class

    Public Delegate Sub StartupEventHandler(sender As Object, e As StartupEventArgs)
    Public Delegate Sub ExitEventHandler(sender As Object, e As ExitEventArgs)

End Namespace

Namespace System.Windows.Controls

    Public Class UserControl
        Inherits ContentControl
    End Class

    Public Class ListBox
        Inherits Control
    End Class

End Namespace

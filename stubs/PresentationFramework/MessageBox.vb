' Stand-in for WPF's message box under Mono: the types let a method that shows one load; the box
' can't be shown here, so Show throws.

Namespace System.Windows

    Public Enum MessageBoxButton
        OK = 0
        OKCancel = 1
        YesNoCancel = 3
        YesNo = 4
    End Enum

    Public Enum MessageBoxImage
        None = 0
        [Error] = 16
        Question = 32
        Warning = 48
        Exclamation = 48
        Information = 64
    End Enum

    Public Enum MessageBoxResult
        None = 0
        OK = 1
        Cancel = 2
        Yes = 6
        No = 7
    End Enum

    Public NotInheritable Class MessageBox

        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
            Throw New PlatformNotSupportedException("WPF message boxes can't be shown under Mono.")
        End Function

        Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult
            Throw New PlatformNotSupportedException("WPF message boxes can't be shown under Mono.")
        End Function

    End Class

End Namespace

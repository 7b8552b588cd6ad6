Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' The system's folder browser, over a WPF window.
''' </summary>
Public NotInheritable Class BrowseForFolder

    ''' <summary>
    ''' The folder chosen, or "" when the user cancels.
    ''' </summary>
    Public Shared Function ShowDialog(owner As Window, title As String, startPath As String) As String
        Using dialog As New Forms.FolderBrowserDialog With {.Description = title, .SelectedPath = startPath}
            Dim ownerWindow As New Forms.NativeWindow
            ownerWindow.AssignHandle(New WindowInteropHelper(owner).Handle)
            Try
                Return If(dialog.ShowDialog(ownerWindow) = Forms.DialogResult.OK, dialog.SelectedPath, "")
            Finally
                ownerWindow.ReleaseHandle()
            End Try
        End Using
    End Function

End Class

' Stand-in for CefSharp's FrameLoadStartEventArgs (CefSharp is not served here): the address
' a frame of the browser starts to load.

Public Class FrameLoadStartEventArgs
    Inherits EventArgs

    Public Sub New(url As String)
        Me.Url = url
    End Sub

    Public ReadOnly Property Url As String

End Class

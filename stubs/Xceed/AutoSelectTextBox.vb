' Compile-only stand-in for the Xceed WPF toolkit's AutoSelectTextBox (the toolkit is not served here):
' a plain WPF TextBox under the toolkit's name.

''' <summary>
''' A text box; the part only focuses it and reads its text.
''' </summary>
Public Class AutoSelectTextBox
    Inherits TextBox

End Class

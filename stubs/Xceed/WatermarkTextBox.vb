' Compile-only stand-in for the Xceed WPF toolkit's WatermarkTextBox (the toolkit is not served here):
' a text box that keeps the watermark it is given; the watermark is not drawn.

''' <summary>
''' A text box with a watermark (the hint shown while it is empty), which it only stores.
''' </summary>
Public Class WatermarkTextBox
    Inherits AutoSelectTextBox

    Public Property Watermark As Object

End Class

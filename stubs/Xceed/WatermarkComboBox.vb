' Compile-only stand-in for the Xceed WPF toolkit's WatermarkComboBox (the toolkit is not served here):
' a plain WPF ComboBox under the toolkit's name.

''' <summary>
''' A combo box; the part handles its DropDownOpened and keeps a value in its Tag.
''' </summary>
Public Class WatermarkComboBox
    Inherits ComboBox

End Class

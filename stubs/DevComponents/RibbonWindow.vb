' Compile-only stand-in for DotNetBar for WPF's DevComponents.WpfRibbon.RibbonWindow (the library is
' not served here): a plain WPF Window under the library's name.

''' <summary>
''' The window that ribbon windows derive from.
''' </summary>
Public Class RibbonWindow
    Inherits Window

End Class

' Compile-only stand-in for DotNetBar for WPF's ribbon (DevComponents.WpfRibbon Ribbon, RibbonTab and
' RibbonBar; the library is not served here): plain WPF items controls that show what they hold.

''' <summary>
''' The ribbon: holds its tabs.
''' </summary>
Public Class Ribbon
    Inherits ItemsControl

End Class

''' <summary>
''' One tab of the ribbon: a header and the bars it holds, with the name and colour of the tab group
''' it belongs to (stored only).
''' </summary>
Public Class RibbonTab
    Inherits HeaderedItemsControl

    Public Property Group As String

    Public Property GroupColor As Color

End Class

''' <summary>
''' One bar (group of buttons) of a tab: a header and the controls it holds, with a title (stored only).
''' </summary>
Public Class RibbonBar
    Inherits HeaderedItemsControl

    Public Property Title As String

End Class

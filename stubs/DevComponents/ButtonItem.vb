' Compile-only stand-in for DotNetBar for WPF's ribbon buttons (DevComponents.WpfRibbon ButtonItem and
' ButtonDropDown; the library is not served here): plain WPF buttons.

''' <summary>
''' A ribbon button: its Text is the button's content; the large image and the size it takes in the bar
''' are stored only.
''' </summary>
Public Class ButtonItem
    Inherits Button

    Public Property Text As String
        Get
            Return TryCast(Content, String)
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Public Property ImageLarge As ImageSource

    Public Property SizeDefinition As String

End Class

''' <summary>
''' A ribbon button with a drop-down; the part only handles its Click.
''' </summary>
Public Class ButtonDropDown
    Inherits Button

End Class

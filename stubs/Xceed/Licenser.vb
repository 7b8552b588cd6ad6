' Compile-only stand-in for the Xceed WPF toolkit's Licenser (the toolkit is not served here).
' It only keeps the key it is given; no toolkit control exists behind it.

''' <summary>
''' Holds the licence key the application sets before it uses a toolkit control.
''' </summary>
Public NotInheritable Class Licenser

    Public Shared Property LicenseKey As String

End Class

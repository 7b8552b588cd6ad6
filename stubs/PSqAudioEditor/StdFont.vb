' Stand-in for the OLE font object stdole.StdFont (stdole.dll is not among the reference assemblies used
' here), as the audio editor's scales take it: a name and a size in points.

Namespace stdole

    Public Class StdFont
        Public Property Name As String
        Public Property Size As Decimal
    End Class

End Namespace

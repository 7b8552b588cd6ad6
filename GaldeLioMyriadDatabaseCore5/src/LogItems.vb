''' <summary>
''' Log items in log order.
''' </summary>
Public Class LogItems
    Inherits List(Of LogItem)
End Class

''' <summary>
''' Log items in log order.
''' </summary>
Public Class LogItems
    Inherits List(Of LogItem)

    Public Sub AddItems(items As LogItems)
        AddRange(items)
    End Sub

End Class

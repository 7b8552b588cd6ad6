''' <summary>
''' Log items in log order.
''' </summary>
Public Class LogItems
    Inherits List(Of LogItem)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of LogItem))
        MyBase.New(items)
    End Sub

End Class

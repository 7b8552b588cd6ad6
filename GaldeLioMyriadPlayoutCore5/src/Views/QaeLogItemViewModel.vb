Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' An active item of a station's QAE as the dashboard shows it.
''' </summary>
Public Class QaeLogItemViewModel
    Inherits LogItemViewModel

    Public Sub New(item As QaeBaseItem)
        MyBase.New(item.LogItem)
        QaeItem = item
    End Sub

    Public ReadOnly Property QaeItem As QaeBaseItem

    Public ReadOnly Property Title As String
        Get
            Return If(LogItem?.ItemTitle, QaeItem.ToString())
        End Get
    End Property

End Class

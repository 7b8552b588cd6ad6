Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' The base of a station's audio engine: what its items' events carry and how an item is dumped.
''' </summary>
Public MustInherit Class QaeBase
    Inherits IQae

    ''' <summary>
    ''' Standalone: the item alone is dumped; WithSecondary: its secondary item with it.
    ''' </summary>
    Public Enum DumpTypeEnum
        Standalone = 0
        WithSecondary
    End Enum

    Public Class QaeItemEventArgs
        Inherits EventArgs

        Public Sub New(item As QaeBaseItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As QaeBaseItem
    End Class

End Class

Imports System.Windows.Media

''' <summary>
''' A log item as the views show it, in the colours of the program's skin.
''' </summary>
Public Class LogItemViewModel

    ''' <summary>
    ''' The colours of an item that has none of its own; the program sets them with its skin.
    ''' </summary>
    Public Shared Property DefaultBackColor As Color = Colors.White
    Public Shared Property DefaultTextColor As Color = Colors.Black

    Public Sub New(logItem As LogItem)
        Me.LogItem = logItem
    End Sub

    Public ReadOnly Property LogItem As LogItem

End Class

' Compile-only stand-in for Xceed's Xceed.Wpf.DataGrid.DataGridSelectionChangedEventArgs (the Xceed
' data grid is not served here): the type a selection-changed handler takes; the part reads nothing from it.

Namespace Global.Xceed.Wpf.DataGrid

    Public Class DataGridSelectionChangedEventArgs
        Inherits EventArgs

    End Class

End Namespace

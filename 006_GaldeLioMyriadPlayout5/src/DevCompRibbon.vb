''' <summary>
''' Sets up the tiles' ribbons.
''' </summary>
Public Module DevCompRibbon

    ''' <summary>
    ''' With noContextMenu the ribbon opens no context menu of its own (its tile marks right-clicks handled).
    ''' </summary>
    Public Sub SetupRibbon(ribbon As DevComponents.WpfRibbon.Ribbon, noContextMenu As Boolean)
        ContextMenuService.SetIsEnabled(ribbon, Not noContextMenu)
    End Sub

End Module

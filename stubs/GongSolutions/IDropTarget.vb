' Compile-only stand-in for gong-wpf-dragdrop's IDropTarget (the library is not served here):
' what a drop handler implements.

''' <summary>
''' A drop handler: DragOver says whether and how the data may be dropped, Drop takes it.
''' </summary>
Public Interface IDropTarget

    Sub DragOver(dropInfo As IDropInfo)

    Sub Drop(dropInfo As IDropInfo)

End Interface

' Compile-only stand-in for DotNetBar for WPF's tree (DevComponents.WPF.Controls AdvTree and AdvTreeNode;
' the library is not served here): a plain WPF TreeView whose items are shown in AdvTreeNodes.

Namespace Global.DevComponents.WPF.Controls

    ''' <summary>
    ''' A tree of nodes; each item is shown in an AdvTreeNode.
    ''' </summary>
    Public Class AdvTree
        Inherits TreeView

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New AdvTreeNode()
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is AdvTreeNode
        End Function

    End Class

    ''' <summary>
    ''' One node of an AdvTree (the part reads its DataContext); its child items are AdvTreeNodes too.
    ''' </summary>
    Public Class AdvTreeNode
        Inherits TreeViewItem

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New AdvTreeNode()
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is AdvTreeNode
        End Function

    End Class

End Namespace

' Tree item whose child containers are again ExtendedTreeViewItem, created through
' CreateItemWithBinding, so every nested level uses this type.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ExtendedTreeViewItem
    Inherits TreeViewItem

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return CreateItemWithBinding()
    End Function

    Public Shared Function CreateItemWithBinding() As ExtendedTreeViewItem
        Return New ExtendedTreeViewItem()
    End Function

    Public Event OnHierarchyMouseUp As MouseEventHandler

End Class

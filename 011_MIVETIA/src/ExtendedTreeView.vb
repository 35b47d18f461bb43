' Uses ExtendedTreeViewItem for every container and re-raises their OnHierarchyMouseUp as its own
' event, with this tree as sender. FindItemNode looks up the generated container of a data item by
' reference. On Loaded, that search selects the container of the attached ComboBoxTreeView's
' SelectedItem. The search expands collapsed branches so their containers exist, then collapses
' any branch that held no match.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ExtendedTreeView
    Inherits TreeView

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        ' Top-level containers are subscribed here, so a mouse-up raised by one of them reaches
        ' listeners of this tree.
        Dim result As ExtendedTreeViewItem = ExtendedTreeViewItem.CreateItemWithBinding()
        AddHandler result.OnHierarchyMouseUp, AddressOf OnChildItemMouseLeftButtonUp
        Return result
    End Function
    Private Sub OnChildItemMouseLeftButtonUp(sender As Object, e As MouseEventArgs)
        RaiseEvent OnHierarchyMouseUp(Me, e)
    End Sub
    Public Event OnHierarchyMouseUp As MouseEventHandler

    Public Shared ReadOnly ComboBoxTreeViewProperty As DependencyProperty = DependencyProperty.Register("ComboBoxTreeView", GetType(ComboBoxTreeView), GetType(ExtendedTreeView), New PropertyMetadata(Nothing))
    Public Property ComboBoxTreeView As ComboBoxTreeView
        Get
            Return TryCast(GetValue(ComboBoxTreeViewProperty), ComboBoxTreeView)
        End Get
        Set(value As ComboBoxTreeView)
            SetValue(ComboBoxTreeViewProperty, value)
        End Set
    End Property

    Private Sub ExtendedTreeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.ComboBoxTreeView IsNot Nothing AndAlso Me.ComboBoxTreeView.SelectedItem IsNot Nothing Then
            ' Runs after Loaded so top-level containers have been generated; if nothing is found,
            ' the selection is left as it is.
            Dim item As ExtendedTreeViewItem = FindItemNode(Me.ComboBoxTreeView.SelectedItem)
            If item IsNot Nothing Then item.IsSelected = True
        End If
    End Sub

    'https://msdn.microsoft.com/en-us/library/ms750530(v=vs.110).aspx
    Public Function FindItemNode(item As Object) As ExtendedTreeViewItem
        Dim result As ExtendedTreeViewItem = Nothing
        ' Items are compared by reference (Is), so an equal but distinct object is not found.
        ' Passing Nothing matches only a Nothing item, and instead walks the whole tree clearing
        ' IsSelected on each container.
        For Each item2 In Me.Items
            ' ContainerFromItem gives Nothing for an item that has no generated container, so that
            ' item and everything under it are skipped.
            Dim itemContainer = TryCast(Me.ItemContainerGenerator.ContainerFromItem(item2), ExtendedTreeViewItem)
            If itemContainer IsNot Nothing Then
                If item2 Is item Then
                    result = itemContainer
                    Exit For
                Else
                    If item Is Nothing AndAlso itemContainer IsNot Nothing Then itemContainer.IsSelected = False
                    result = FindItemNodeInChildren(itemContainer, item)
                    If result IsNot Nothing Then Exit For
                    If item Is Nothing AndAlso result IsNot Nothing Then result.IsSelected = False
                End If
            End If
        Next
        Return result
    End Function

    'https://msdn.microsoft.com/en-us/library/ms750530(v=vs.110).aspx
    Protected Function FindItemNodeInChildren(parent As ExtendedTreeViewItem, item As Object) As ExtendedTreeViewItem
        If parent Is Nothing Then Return Nothing

        '--- Customization (for Dear Lazy developers who want to optimize two lines of code)
        Dim laststate As Boolean = parent.IsExpanded
        ' A collapsed item has no child containers, so it is expanded and laid out at once to let
        ' ContainerFromItem succeed below.
        If Not laststate Then
            parent.IsExpanded = True
            parent.UpdateLayout()
        End If
        '--- End of customization

        Dim result As ExtendedTreeViewItem = Nothing
        For Each item2 In parent.Items
            Dim itemContainer = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item2), ExtendedTreeViewItem)
            If item2 Is item AndAlso itemContainer IsNot Nothing Then
                result = itemContainer
                Exit For
            End If
            If item Is Nothing AndAlso itemContainer IsNot Nothing Then itemContainer.IsSelected = False
            result = FindItemNodeInChildren(itemContainer, item)
            If result IsNot Nothing Then Exit For
            If item Is Nothing AndAlso result IsNot Nothing Then result.IsSelected = False
        Next

        '--- Customization again
        If result Is Nothing AndAlso parent.IsExpanded <> laststate Then parent.IsExpanded = laststate
        If result IsNot Nothing Then parent.IsExpanded = True
        '--- End of customization

        Return result
    End Function

End Class

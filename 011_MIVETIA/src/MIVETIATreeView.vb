' Extends C1TreeView with MySelectedItem, a data-item selection kept in step with the container
' selection in both directions. SelectionChanged copies the selected container's DataContext into
' it, and assigning it through its setter finds the matching container with FindItemNode and
' selects it. Containers exist only for realized nodes, so the lookup expands collapsed parents
' while it searches, and Loaded and ItemPrepared select the matching container once it is created.
' Shift with Up or Down collapses or expands the whole tree, and each item container's click is
' forwarded as ItemClickMIVETIA.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF

''' <summary>
''' Tree view that keeps MySelectedItem, a data item, in step with the selected C1TreeViewItem
''' container, and raises ItemClickMIVETIA when any item container is clicked.
''' </summary>
Public Class MIVETIATreeView
    Inherits C1TreeView

    Public Event ItemClickMIVETIA As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Public so the item click handlers wired in OnItemPrepared can raise the event on the owning
    ''' tree.
    ''' </summary>
    Public Sub OnItemClickMIVETIA()
        RaiseEvent ItemClickMIVETIA(Me, EventArgs.Empty)
    End Sub

    Public Sub New()
        _objCurrentSelectedItem = Nothing
    End Sub

    Protected Overrides Sub PrepareContainerForItemOverride(ByVal element As DependencyObject, ByVal item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)
    End Sub

    Private Sub OpenOrCloseNodes(ByVal Open As Boolean)
        ' Replaces any existing ItemContainerStyle; every container then takes IsExpanded from
        ' this setter unless it has a local value.
        Dim s As New Style()
        s.TargetType = GetType(C1TreeViewItem)

        s.Setters.Add(New Setter(C1TreeViewItem.IsExpandedProperty, Open))
        Me.ItemContainerStyle = s
    End Sub

    ''' <summary>
    ''' Holds a data item, compared by reference with Is, not a container. Bindings and XAML set the
    ''' value without calling the CLR setter below, so for them the container is selected by the
    ''' Loaded and ItemPrepared handlers instead of FindItemNode.
    ''' </summary>
    Public Shared ReadOnly MySelectedItemProperty As DependencyProperty = DependencyProperty.Register("MySelectedItem", GetType(Object), GetType(MIVETIATreeView), New PropertyMetadata(Nothing))

    Public Property MySelectedItem As Object
        Get
            Return GetValue(MySelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(MySelectedItemProperty, value)
            Dim SelectedItem As C1TreeViewItem
            ' A Nothing value makes FindItemNode deselect every container it visits and return
            ' Nothing, so nothing gets selected.
            SelectedItem = FindItemNode(MySelectedItem)
            If SelectedItem IsNot Nothing Then
                SelectedItem.IsSelected = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default True. False stops SelectionChanged from updating MySelectedItem, so the container
    ''' selection can move without touching the data selection.
    ''' </summary>
    Public Shared ReadOnly IsSelectionChangedActiveProperty As DependencyProperty = DependencyProperty.Register("IsSelectionChangedActive", GetType(Boolean), GetType(MIVETIATreeView), New PropertyMetadata(True))

    Public Property IsSelectionChangedActive As Boolean
        Get
            Return GetValue(IsSelectionChangedActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectionChangedActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Recursive: sets IsExpanded on Item and all its descendants. UpdateLayout forces child
    ''' containers to be generated so ContainerFromIndex can return them; a child not yet generated
    ''' comes back Nothing and is skipped by the null check.
    ''' </summary>
    Private Sub ExpandItem(ByVal Expand As Boolean, ByVal Item As C1TreeViewItem)
        Dim objItemCurrent As C1TreeViewItem

        If Item IsNot Nothing Then
            Item.IsExpanded = Expand
            Item.UpdateLayout()
            If Item.HasItems Then
                For i As Integer = 0 To Item.Items.Count - 1
                    objItemCurrent = Item.ItemContainerGenerator.ContainerFromIndex(i)
                    ExpandItem(Expand, objItemCurrent)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks ParentItem up to the root, expanding Item and every ancestor.
    ''' </summary>
    Private Sub ExpandParentItems(ByVal Item As C1TreeViewItem)
        Item.IsExpanded = True
        If Item.ParentItem IsNot Nothing Then
            ExpandParentItems(Item.ParentItem)
        End If
    End Sub

    ' Ausgewähltes Element finden und setzen
    Private Sub SetSelectedItem(ByVal item As C1TreeViewItem)
        ' Depth-first over the children of item. A child whose data item Is MySelectedItem gets
        ' its parent expanded and is selected; every other child is searched in turn, so all
        ' matches in the subtree end up selected.
        Dim objItem As Object
        Dim objItemCurrent As C1TreeViewItem

        For Each objItem In item.Items
            objItemCurrent = item.ItemContainerGenerator.ContainerFromItem(objItem)
            If objItem Is Me.MySelectedItem Then
                objItemCurrent.ParentItem.IsExpanded = True
                objItemCurrent.IsSelected = True
            Else
                Me.SetSelectedItem(objItemCurrent)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every prepared container gets a Click handler that raises ItemClickMIVETIA on its owning
    ''' tree, so listeners subscribe to the tree only.
    ''' </summary>
    Protected Overrides Sub OnItemPrepared(e As ItemPreparedEventArgs)
        Dim li As C1TreeViewItem = CType(e.Element, C1TreeViewItem)
        AddHandler li.Click, Sub()
                                 CType(li.TreeView, MIVETIATreeView).OnItemClickMIVETIA()
                             End Sub
        MyBase.OnItemPrepared(e)

    End Sub

    ''' <summary>
    ''' Searches the root items in order and returns the first container whose data item Is item,
    ''' descending with FindItemNodeInChildren, or Nothing. With item Nothing no match occurs, so
    ''' the walk covers the whole tree and deselects every container it reaches; the setter relies
    ''' on this to clear the selection.
    ''' </summary>
    Public Function FindItemNode(ByVal item As Object) As C1TreeViewItem
        Dim nextItem As Object
        Dim nextNode As C1TreeViewItem
        Dim startNode As C1TreeViewItem = Nothing
        For Each nextItem In Me.Items
            ' Root items with no generated container are skipped together with their subtrees.
            nextNode = TryCast(Me.ItemContainerGenerator.ContainerFromItem(nextItem), C1TreeViewItem)
            If nextNode IsNot Nothing Then
                If nextItem Is item Then
                    startNode = nextNode
                    Exit For
                Else
                    If item Is Nothing AndAlso nextNode IsNot Nothing Then
                        nextNode.IsSelected = False
                    End If

                    startNode = FindItemNodeInChildren(nextNode, item)
                    If startNode IsNot Nothing Then
                        Exit For
                    Else
                        If item Is Nothing AndAlso startNode IsNot Nothing Then
                            startNode.IsSelected = False
                        End If
                    End If
                End If
            End If

        Next
        Return startNode
    End Function

    ''' <summary>
    ''' At each level a collapsed parent is expanded and laid out so its children get containers. If
    ''' the item is found below, the parent stays expanded; otherwise its original state is
    ''' restored. Example: a target under collapsed A, then collapsed B, is found, so B and A both
    ''' stay expanded, while other branches searched on the way are collapsed again.
    ''' </summary>
    Protected Function FindItemNodeInChildren(ByVal parent As C1TreeViewItem, ByVal item As Object) As C1TreeViewItem
        Dim nextItem As Object
        Dim nextNode As C1TreeViewItem
        Dim startNode As C1TreeViewItem = Nothing
        If parent Is Nothing Then Return Nothing
        Dim isExpanded As Boolean = parent.IsExpanded

        ' If the parent is not expanded, expand it
        ' and update the layout, so that the ItemContainerGenerator
        ' creates containers for the children items.

        If isExpanded = False Then
            parent.IsExpanded = True
            parent.UpdateLayout()
        End If

        For Each nextItem In parent.Items
            nextNode = TryCast(parent.ItemContainerGenerator.ContainerFromItem(nextItem), C1TreeViewItem)
            ' Unlike FindItemNode, the match is tested before the null check, and a Nothing
            ' container is passed on to the recursive call, which returns Nothing at once.
            If nextItem Is item AndAlso nextNode IsNot Nothing Then
                startNode = nextNode
                Exit For
            Else
                If item Is Nothing AndAlso nextNode IsNot Nothing Then
                    nextNode.IsSelected = False
                End If

                startNode = FindItemNodeInChildren(nextNode, item)
                If startNode IsNot Nothing Then
                    Exit For
                Else
                    If item Is Nothing AndAlso startNode IsNot Nothing Then
                        startNode.IsSelected = False
                    End If
                End If
            End If
        Next
        ' If we never found the tree view item that we wanted, and
        ' we expanded the parent, collapse it to restore the tree
        ' to its original state.

        If startNode Is Nothing Then
            If parent.IsExpanded <> isExpanded Then
                parent.IsExpanded = isExpanded
            End If
        Else
            ' Expand the parent so we can see what we searched for
            parent.IsExpanded = True
        End If
        Return startNode
    End Function

    ''' <summary>
    ''' Selects a container as it is generated if its data item Is MySelectedItem, which covers
    ''' nodes realized after the value was set.
    ''' </summary>
    Private Sub MIVETIATreeView_ItemPrepared(sender As Object, e As ItemPreparedEventArgs) Handles Me.ItemPrepared

        If MySelectedItem IsNot Nothing Then
            If e.Item IsNot Nothing AndAlso MySelectedItem Is e.Item Then
                CType(e.Element, C1TreeViewItem).IsSelected = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only Shift combinations act: Shift+Down expands and Shift+Up collapses every root container
    ''' and all its descendants through ExpandItem.
    ''' </summary>
    Private Sub MIVETIATreeView_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Dim objItemCurrent As C1TreeViewItem
        If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then
            If e.Key = Key.Down Or e.Key = Key.Up Then
                Dim Expand As Boolean = False
                If e.Key = Key.Down Then
                    Expand = True
                ElseIf e.Key = Key.Up Then
                    Expand = False
                End If
                For i As Integer = 0 To Me.Items.Count - 1
                    objItemCurrent = Me.ItemContainerGenerator.ContainerFromIndex(i)
                    ExpandItem(Expand, objItemCurrent)
                Next

            End If
            Return
        End If

    End Sub

    ''' <summary>
    ''' The last container reported by SelectionChanged.
    ''' </summary>
    Private _objCurrentSelectedItem As C1TreeViewItem

    ' Ausgewähltes Element finden und setzen
    Private Sub MIVETIATreeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' MySelectedItem may have been set before any containers existed, so the matching node is
        ' looked up and selected once the tree is loaded.
        If Me.MySelectedItem IsNot Nothing Then
            Dim SelectedItem As C1TreeViewItem
            SelectedItem = FindItemNode(Me.MySelectedItem)
            If SelectedItem IsNot Nothing Then
                SelectedItem.IsSelected = True
            End If
        End If
    End Sub

    Private Sub MIVETIATreeView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Me.SelectionChanged
        ' Workaraound that IsSelect of last item is not set
        If IsSelectionChangedActive AndAlso e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 AndAlso e.AddedItems(0) IsNot Nothing Then
            _objCurrentSelectedItem = e.AddedItems(0)
            Me.MySelectedItem = _objCurrentSelectedItem.DataContext
        End If
    End Sub

End Class

' Extends C1TreeView with a bindable MySelectedItem. It follows the data item of the selected node
' and, when set from outside, selects the node holding that item. Lookup walks the generated
' containers depth first. It expands collapsed nodes for a moment so their children exist, and
' collapses them again unless the target lies below. Nodes prepared later are selected when they
' match by IDataObjectBase ID or Equals, and Loaded repeats the lookup. Shift with Down or Up
' expands or collapses the whole tree.
Imports System.Windows
Imports System.Windows.Input
Imports C1.WPF
Public Class MaxxTreeView
    Inherits C1TreeView

    ''' <summary>
    ''' Set on every qualifying selection change but never read.
    ''' </summary>
    Private _objCurrentSelectedItem As C1TreeViewItem


    Public Sub New()

        _objCurrentSelectedItem = Nothing

    End Sub

#Region "MySelectedItem"

    ''' <summary>
    ''' Both directions run through this property. SelectionChanged writes the node's DataContext
    ''' here, and an outside write fires the callback that selects the matching node.
    ''' </summary>
    Public Shared ReadOnly MySelectedItemProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(MySelectedItem),
    GetType(Object),
    GetType(MaxxTreeView),
    New PropertyMetadata(New PropertyChangedCallback(AddressOf OnSelectedItemChanged)))

    Public Property MySelectedItem As Object
        Get
            Return GetValue(MySelectedItemProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(MySelectedItemProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, MaxxTreeView).SelectedItemChanged()
    End Sub

    ''' <summary>
    ''' Assigning Nothing leaves the current selection untouched. FindItemNode matches by reference
    ''' only, so an equal but different instance is selected only later, through ItemPrepared.
    ''' </summary>
    Protected Overridable Sub SelectedItemChanged()
        If MySelectedItem Is Nothing = False Then
            Dim objTreeViewItem As C1TreeViewItem = FindItemNode(MySelectedItem)
            If objTreeViewItem Is Nothing = False Then
                objTreeViewItem.IsSelected = True
            End If

        End If
    End Sub

#End Region

#Region "ExpandItem Set Helper"
    ''' <summary>
    ''' UpdateLayout generates the child containers before they are walked. Children whose container
    ''' is still Nothing are skipped.
    ''' </summary>
    Private Sub ExpandItem(Expand As Boolean, Item As C1TreeViewItem)
        If Item Is Nothing = False Then
            Item.IsExpanded = Expand
            Item.UpdateLayout()
            If Item.HasItems Then
                For intIndex = 0 To Item.Items.Count - 1
                    Dim objItem As C1TreeViewItem = CType(Item.ItemContainerGenerator.ContainerFromIndex(intIndex), C1TreeViewItem)
                    ExpandItem(Expand, objItem)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expands the item and then each ancestor through ParentItem.
    ''' </summary>
    Private Sub ExpandParentItems(Item As C1TreeViewItem)
        Item.IsExpanded = True
        If Item.ParentItem Is Nothing = False Then
            ExpandParentItems(Item.ParentItem)
        End If
    End Sub

    ''' <summary>
    ''' Compares children by reference with MySelectedItem and recurses into non-matching children.
    ''' It assumes a container exists for every child.
    ''' </summary>
    Private Sub SetSelectedItem(item As C1TreeViewItem)
        Dim objEnumerable As IEnumerable = item.Items
        For Each childItem In objEnumerable
            Dim currentTvItem As C1TreeViewItem = CType(item.ItemContainerGenerator.ContainerFromItem(childItem), C1TreeViewItem)
            If childItem Is MySelectedItem Then
                currentTvItem.ParentItem.IsExpanded = True
                currentTvItem.IsSelected = True
            Else
                SetSelectedItem(currentTvItem)
            End If
        Next
    End Sub
#End Region

#Region "ExsitingItems"
    ''' <summary>
    ''' Checks visible top-level containers in order and returns either the matching one or the
    ''' first match found below it. With no match, p ends as Nothing. When item is Nothing, every
    ''' visible node visited is deselected and the result is Nothing.
    ''' </summary>
    Public Function FindItemNode(item As Object) As C1TreeViewItem
        Dim p As C1TreeViewItem = Nothing
        For Each i As Object In MyBase.Items
            p = TryCast(MyBase.ItemContainerGenerator.ContainerFromItem(i), C1TreeViewItem)
            If p IsNot Nothing AndAlso p.IsVisible Then
                If i Is item Then
                    Exit For
                End If
                If item Is Nothing AndAlso p IsNot Nothing Then
                    p.IsSelected = False
                End If
                p = Me.FindItemNodeInChildren(p, item)
                If p IsNot Nothing Then
                    Exit For
                End If
                If item Is Nothing AndAlso p IsNot Nothing Then
                    p.IsSelected = False
                End If
            Else
                p = Nothing
            End If
        Next
        Return p
    End Function

    ''' <summary>
    ''' A collapsed parent is expanded and laid out first, so its child containers exist for the
    ''' search. If a target sits two levels below a collapsed node A, then A and the intermediate
    ''' node stay expanded. Siblings searched before it are collapsed again.
    ''' </summary>
    Protected Function FindItemNodeInChildren(parent As C1TreeViewItem, item As Object) As C1TreeViewItem
        If parent Is Nothing Then
            Return Nothing
        End If
        Dim flag As Boolean = parent.IsExpanded
        Dim treeViewItem As C1TreeViewItem = Nothing
        If Not flag Then
            parent.IsExpanded = True
            parent.UpdateLayout()
        End If
        For Each o As Object In parent.Items
            treeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromItem(o), C1TreeViewItem)
            If o Is item AndAlso treeViewItem IsNot Nothing Then
                Exit For
            End If
            If item Is Nothing AndAlso treeViewItem IsNot Nothing Then
                treeViewItem.IsSelected = False
            End If
            treeViewItem = Me.FindItemNodeInChildren(treeViewItem, item)
            If treeViewItem IsNot Nothing Then
                Exit For
            End If
            If item Is Nothing AndAlso treeViewItem IsNot Nothing Then
                treeViewItem.IsSelected = False
            End If
        Next
        ' No match below this parent, so its original expansion state is restored.
        If treeViewItem Is Nothing AndAlso parent.IsExpanded <> flag Then
            parent.IsExpanded = flag
        End If
        If treeViewItem IsNot Nothing Then
            parent.IsExpanded = True
        End If
        Return treeViewItem
    End Function

#End Region

#Region "Treeview Event Handler"
    ''' <summary>
    ''' Covers containers generated after the lookup, such as children of a node expanded later. Two
    ''' IDataObjectBase objects match by ID; any other pair falls back to Equals.
    ''' </summary>
    Private Sub MIVETIATreeView_ItemPrepared(sender As Object, e As ItemPreparedEventArgs) Handles Me.ItemPrepared
        If MySelectedItem Is Nothing = False AndAlso e.Item Is Nothing = False Then
            If GetType(IDataObjectBase).IsAssignableFrom(MySelectedItem.GetType) AndAlso GetType(IDataObjectBase).IsAssignableFrom(e.Item.GetType) Then
                If CType(MySelectedItem, IDataObjectBase).ID = CType(e.Item, IDataObjectBase).ID Then
                    CType(e.Element, C1TreeViewItem).IsSelected = True
                End If
            Else
                If MySelectedItem.Equals(e.Item) Then
                    CType(e.Element, C1TreeViewItem).IsSelected = True
                End If
            End If

        End If
    End Sub

    Private Sub MIVETIATreeView_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If CBool(System.Windows.Input.Keyboard.Modifiers And ModifierKeys.Shift) Then

            If e.Key = Key.Down Or e.Key = Key.Up Then
                ' Default Treeview Verhlaten auf Expand All kommt wenn mann bei expand mit der Maus nach Draussen geht.
                ' Deshalb also ShiftKey pressed und Down Oder Up = ListBox Verhalten imitieren
                Dim IsExpand As Boolean = False

                ' Down expands every node and Up collapses every node, recursing from each
                ' top-level container.
                If e.Key = Key.Down Then
                    IsExpand = True
                ElseIf e.Key = Key.Up Then
                    IsExpand = False
                End If

                For intIndex = 0 To Items.Count - 1
                    Dim objItem As C1TreeViewItem = CType(ItemContainerGenerator.ContainerFromIndex(intIndex), C1TreeViewItem)
                    ExpandItem(IsExpand, objItem)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' A MySelectedItem set before the tree loads finds no containers, so the lookup is repeated
    ''' once the tree has loaded.
    ''' </summary>
    Private Sub MIVETIATreeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set MySelected Item
        If MySelectedItem Is Nothing = False Then
            Dim objTreeViewItem As C1TreeViewItem = FindItemNode(MySelectedItem)
            If objTreeViewItem Is Nothing = False Then
                objTreeViewItem.IsSelected = True
            End If
        End If
    End Sub

    Private Sub MIVETIATreeView_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles Me.SelectionChanged
        If Not e.AddedItems Is Nothing Then
            ' The added item is treated as a C1TreeViewItem container, and MySelectedItem receives
            ' its DataContext. Hidden nodes, and changes that only remove items, leave
            ' MySelectedItem unchanged.
            If e.AddedItems.Count > 0 AndAlso Not e.AddedItems(0) Is Nothing AndAlso CType(e.AddedItems(0), C1TreeViewItem).IsVisible Then
                _objCurrentSelectedItem = CType(e.AddedItems(0), C1TreeViewItem)
                MySelectedItem = _objCurrentSelectedItem.DataContext
            End If

        End If
    End Sub

#End Region

End Class

' Stand-in for ComponentOne C1.WPF.4: tree node, a standard WPF HeaderedItemsControl that knows
' its tree and parent node, can be expanded and selected, and raises Click on a left mouse click.

Public Class C1TreeViewItem
    Inherits HeaderedItemsControl

    ''' <summary>
    ''' IsExpanded is only stored here, and a standard HeaderedItemsControl shows its items either
    ''' way, while ComponentOne's tree node hides its children while collapsed.
    ''' </summary>
    Public Shared ReadOnly IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(C1TreeViewItem), New PropertyMetadata(False))

    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(C1TreeViewItem), New PropertyMetadata(False, AddressOf IsSelectedPropertyChanged))

    Public Event Click As EventHandler(Of SourcedEventArgs)

    Public Property TreeView As C1TreeView
    Public Property ParentItem As C1TreeViewItem

    Public Property IsExpanded As Boolean
        Get
            Return CBool(GetValue(IsExpandedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Private Shared Sub IsSelectedPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim node = DirectCast(d, C1TreeViewItem)
        If node.TreeView Is Nothing Then Return
        If CBool(e.NewValue) Then node.TreeView.SelectItem(node) Else node.TreeView.UnselectItem(node)
    End Sub

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New C1TreeViewItem()
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is C1TreeViewItem
    End Function

    Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)
        If TreeView IsNot Nothing Then TreeView.PrepareItem(DirectCast(element, C1TreeViewItem), Me, item)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If e.Handled Then Return
        e.Handled = True
        IsSelected = True
        RaiseEvent Click(Me, New SourcedEventArgs(Me))
    End Sub
End Class

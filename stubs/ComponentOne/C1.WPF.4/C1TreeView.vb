' Stand-in for ComponentOne C1.WPF.4: tree view, a standard WPF ItemsControl whose containers are
' C1TreeViewItem. SelectedItem is the selected container (not the data item).

Public Class C1TreeView
    Inherits ItemsControl

    Public Event ItemPrepared As EventHandler(Of ItemPreparedEventArgs)
    Public Event SelectionChanged As SelectionChangedEventHandler

    Private _objSelectedItem As C1TreeViewItem

    Public ReadOnly Property SelectedItem As C1TreeViewItem
        Get
            Return _objSelectedItem
        End Get
    End Property

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New C1TreeViewItem()
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is C1TreeViewItem
    End Function

    Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)
        PrepareItem(DirectCast(element, C1TreeViewItem), Nothing, item)
    End Sub

    ''' <summary>Links a container (of any level) to this tree and reports it as prepared.</summary>
    Friend Sub PrepareItem(container As C1TreeViewItem, parent As C1TreeViewItem, item As Object)
        container.TreeView = Me
        container.ParentItem = parent
        If container.IsSelected Then SelectItem(container)
        OnItemPrepared(New ItemPreparedEventArgs(container, item))
    End Sub

    Protected Overridable Sub OnItemPrepared(e As ItemPreparedEventArgs)
        RaiseEvent ItemPrepared(Me, e)
    End Sub

    ''' <summary>Makes the container the only selected one and raises SelectionChanged.</summary>
    Friend Sub SelectItem(container As C1TreeViewItem)
        If container Is _objSelectedItem Then Return
        Dim previous = _objSelectedItem
        _objSelectedItem = container
        Dim removed As New List(Of Object)
        If previous IsNot Nothing Then
            previous.IsSelected = False
            removed.Add(previous)
        End If
        RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Selector.SelectionChangedEvent, removed, New List(Of Object) From {container}))
    End Sub

    Friend Sub UnselectItem(container As C1TreeViewItem)
        If container IsNot _objSelectedItem Then Return
        _objSelectedItem = Nothing
        RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Selector.SelectionChangedEvent, New List(Of Object) From {container}, New List(Of Object)))
    End Sub
End Class

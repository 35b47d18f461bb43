' Stand-in for ComponentOne C1.WPF.4: drag-and-drop manager over standard WPF drag and drop. A
' registered drop target accepts drops and raises DragDrop.

Public Class C1DragDropManager

    Public Event DragDrop As EventHandler(Of DragDropEventArgs)

    ''' <summary>Lets the element accept drops; allowDropTarget False turns it off again.</summary>
    Public Sub RegisterDropTarget(target As UIElement, allowDropTarget As Boolean)
        target.AllowDrop = allowDropTarget
        RemoveHandler target.Drop, AddressOf OnDrop
        If allowDropTarget Then AddHandler target.Drop, AddressOf OnDrop
    End Sub

    Private Sub OnDrop(sender As Object, e As DragEventArgs)
        RaiseEvent DragDrop(Me, New DragDropEventArgs())
    End Sub
End Class

''' <summary>Something was dropped on a registered target.</summary>
Public Class DragDropEventArgs
    Inherits EventArgs
End Class

''' <summary>
''' Repositions an item by one step, or before or after another item.
''' </summary>
Public Interface IMoveMethods(Of T As IObjectBase)
    Sub MoveUp(item As T)
    Sub MoveDown(item As T)
    Sub MoveBefore(item As T, beforeItem As T)
    Sub MoveAfter(item As T, afterItem As T)
End Interface

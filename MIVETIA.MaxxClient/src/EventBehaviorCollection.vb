''' <summary>
''' A plain list of EventBehavior items that adds no members beyond List's own.
''' </summary>
Public Class EventBehaviorCollection
    Inherits List(Of EventBehavior)
End Class

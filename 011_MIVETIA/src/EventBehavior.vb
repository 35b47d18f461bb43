''' <summary>
''' Entry of an EventBehaviorCollection (011 EventCommand.vb, 009). No caller reads a member of it.
''' </summary>
Public Class EventBehavior
End Class

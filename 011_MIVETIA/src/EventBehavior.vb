''' <summary>
''' Entry of an EventBehaviorCollection (EventCommand.vb, MIVETIA.MaxxClient). No caller reads a member of it.
''' </summary>
Public Class EventBehavior
End Class

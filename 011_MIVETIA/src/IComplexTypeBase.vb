''' <summary>
''' IObjectBase with an integer ID, an AutoID flag, a Guid and an IDChanged event.
''' </summary>
Public Interface IComplexTypeBase
    Inherits IObjectBase
    Property ID As Integer
    ReadOnly Property AutoID As Boolean
    ReadOnly Property Guid As Guid

    Event IDChanged As EventHandler(Of EventArgs)
End Interface

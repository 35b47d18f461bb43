''' <summary>
''' Reports whether an object has changes, exposes its tracking node, and raises HasChangesChanged.
''' </summary>
Public Interface IChangeTracking
    ReadOnly Property HasChanges As Boolean
    ReadOnly Property ChangeTracking As IChangeTrackingNode
    Event HasChangesChanged As EventHandler(Of EventArgs)
End Interface

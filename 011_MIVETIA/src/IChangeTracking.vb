''' <summary>
''' This is MIVETIA.IChangeTracking, distinct from System.ComponentModel.IChangeTracking.
''' </summary>
Public Interface IChangeTracking
    ReadOnly Property HasChanges As Boolean

    Event HasChangesChanged As EventHandler(Of EventArgs)

    ReadOnly Property ChangeTracking As IChangeTrackingNode
End Interface

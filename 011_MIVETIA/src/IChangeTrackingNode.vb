''' <summary>
''' Contract for a change-tracking node. IChangeTracking objects join it through AddObject. Tracking
''' is begun, applied and ended, optionally per job Guid and recursively. IsTrackingInProgress
''' reports whether tracking has begun.
''' </summary>
Public Interface IChangeTrackingNode
    Event InvokeChange As EventHandler(Of InvokeChangeEventArgs)
    Event InvokeClear As EventHandler(Of EventArgs)

    Sub BeginTracking()

    Sub BeginTracking(JobId As System.Guid, Rekursiv As Boolean)

    Sub ApplyChanges()

    Sub ApplyChanges(JobId As System.Guid)

    Sub EndTracking()

    Sub EndTracking(InvokeClear As Boolean)

    Sub EndTracking(JobId As System.Guid, InvokeClear As Boolean)

    ReadOnly Property IsTrackingInProgress As Boolean

    Sub AddObject(item As IChangeTracking)
End Interface

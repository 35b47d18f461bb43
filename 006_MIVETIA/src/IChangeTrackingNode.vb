''' <summary>
''' Declares BeginTracking, ApplyChanges and EndTracking with JobId overloads, an
''' IsTrackingInProgress flag, AddObject for IChangeTracking members, and the InvokeChange (carrying
''' InvokeChangeEventArgs) and InvokeClear events.
''' </summary>
Public Interface IChangeTrackingNode
    Event InvokeChange As EventHandler(Of InvokeChangeEventArgs)
    Event InvokeClear As EventHandler(Of EventArgs)
    Sub BeginTracking()
    Sub BeginTracking(JobId As Guid, Rekursiv As Boolean)
    Sub ApplyChanges()
    Sub ApplyChanges(JobId As Guid)
    Sub EndTracking()
    Sub EndTracking(InvokeClear As Boolean)
    Sub EndTracking(JobId As Guid, InvokeClear As Boolean)
    ReadOnly Property IsTrackingInProgress As Boolean
    Sub AddObject(item As IChangeTracking)
End Interface

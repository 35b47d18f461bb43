''' <summary>
''' Adds read-only views of added and deleted items, plus a Begin/End pair around deleted-item
''' handling.
''' </summary>
Public Interface IChangeTrackingList(Of T As IObjectBase)
    Inherits IChangeTracking

    ReadOnly Property AddedItems As ObjectModel.ReadOnlyCollection(Of T)
    ReadOnly Property DeletedItems As ObjectModel.ReadOnlyCollection(Of T)

    Sub BeginManageDeletedItems()
    Sub EndManageDeletedItems()

End Interface

Public Interface IChangeTrackingList(Of T As IObjectBase)
    Inherits IChangeTracking

    ''' <summary>
    ''' BeginManageDeletedItems and EndManageDeletedItems are meant to be called as a pair.
    ''' </summary>
    Sub BeginManageDeletedItems()
    Sub EndManageDeletedItems()

End Interface

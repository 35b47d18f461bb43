''' <summary>
''' Adds a read-only observable Elements view to enumerating a business object's items.
''' </summary>
Public Interface IObjectCollectionBase(Of T As IObjectBase)
    Inherits IObjectBase, IEnumerable(Of T)

    ReadOnly Property Elements As ReadOnlyObservableCollection(Of T)
End Interface

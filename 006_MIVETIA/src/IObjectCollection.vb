''' <summary>
''' A list of business objects that combines change tracking and move methods with the usual list
''' operations. AutoManagePositionNumber turns automatic position numbering on or off, and Elements
''' from the base gives a read-only observable view.
''' </summary>
Public Interface IObjectCollection(Of T As IObjectBase)
    Inherits IObjectCollectionBase(Of T), IChangeTrackingList(Of T), IMoveMethods(Of T)

    Property AutoManagePositionNumber As Boolean
    ReadOnly Property Count As Integer
    Default Property Item(index As Integer) As T

    Sub Sort(comparer As IComparer(Of T))
    Sub Clear()
    Sub Add(item As T)
    Sub AddRange(elements As IEnumerable(Of T))
    Function Contains(item As T) As Boolean
    Sub CopyTo(array As T(), arrayIndex As Integer)
    Function IndexOf(item As T) As Integer
    Sub Insert(index As Integer, item As T)
    Function Remove(item As T) As Boolean
    Sub RemoveAt(index As Integer)
End Interface

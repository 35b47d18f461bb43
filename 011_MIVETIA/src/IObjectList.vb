''' <summary>
''' List contract for IObjectBase items. It offers add, insert, index-based Move, remove and
''' caller-ordered Sort. Change notification, editing, undo, change tracking, validation and
''' item-relative moves all come from inherited interfaces.
''' </summary>
Public Interface IObjectList(Of T As IObjectBase)
    Inherits System.ComponentModel.INotifyPropertyChanged, System.Collections.Specialized.INotifyCollectionChanged, IRZAEditableObject, IUndoableObject, IChangeTracking, IValidation, IChangeTrackingList(Of T), IEnumerable(Of T), IMoveMethods(Of T)

    Sub Sort(comparer As IComparer(Of T))

    Sub Clear()

    Sub Add(item As T)

    Sub AddRange(elements As IEnumerable(Of T))

    Sub CopyTo(array As T(), arrayIndex As Integer)

    Function Contains(item As T) As Boolean

    Function IndexOf(item As T) As Integer

    Sub Insert(index As Integer, item As T)

    Sub Move(oldIndex As Integer, newIndex As Integer)

    Function Remove(item As T) As Boolean

    Sub RemoveAt(index As Integer)
End Interface

' Combines list operations such as Add, Insert, Move and Sort with change tracking, undo points,
' validation, editing and collection-change notifications. One object can therefore act as a
' tracked, undoable list.
Imports System.ComponentModel
Imports System.Collections.Specialized

Public Interface IObjectList(Of T As IObjectBase)
    Inherits INotifyPropertyChanged, INotifyCollectionChanged, IRZAEditableObject, IUndoableObject, IChangeTracking, IValidation, IChangeTrackingList(Of T), IEnumerable(Of T), IMoveMethods(Of T)

    Sub Sort(comparer As IComparer(Of T))

    Sub Add(item As T)
    Sub AddRange(elements As IEnumerable(Of T))
    Sub Clear()
    Sub CopyTo(array As T(), arrayIndex As Integer)
    Function Contains(item As T) As Boolean
    Function IndexOf(item As T) As Integer
    Sub Insert(index As Integer, item As T)
    ''' <summary>
    ''' Index-based move, alongside the item-based moves inherited from IMoveMethods.
    ''' </summary>
    Sub Move(oldIndex As Integer, newIndex As Integer)
    Function Remove(item As T) As Boolean
    Sub RemoveAt(index As Integer)


End Interface

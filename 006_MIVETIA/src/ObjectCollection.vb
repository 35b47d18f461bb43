''' <summary>
''' Concrete collection. Every list operation forwards to ElementSource, so change tracking, undo
''' and deleted item handling all happen in ObjectList.
''' </summary>
<Runtime.Serialization.DataContract()> _
Public Class ObjectCollection(Of T As IObjectBase)
    Inherits ObjectCollectionBase(Of T)
    Implements IObjectCollection(Of T)

#Region "Declarations"
    ''' <summary>
    ''' Raised BEFORE the collection is sorting
    ''' </summary>
    Public Event CollectionSorting As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Raised AFTER the collection is sorting
    ''' </summary>
    Public Event CollectionSorted As EventHandler(Of EventArgs)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Parameterless class constructor
    ''' </summary>
    Public Sub New()
        MyBase.New
        ' Assigned through the property so the read-only view and event relaying are set up.
        ' Instances built with New always have a list. Deserialized ones get theirs from the "es"
        ' member.
        MyBase.ElementSource = New ObjectList(Of T)
    End Sub

    ''' <summary>
    ''' Class constructor
    ''' </summary>
    ''' <param name="elements">Elements to be added</param>
    Public Sub New(ByVal elements As System.Collections.Generic.IEnumerable(Of T))
        ' Me.New must run first so the inner list exists before items are added. Passing Nothing
        ' for elements makes the For Each in AddRange throw.
        Me.New
        Me.AddRange(elements)
    End Sub
#End Region


#Region "Properties"
    ''' <summary>
    ''' Returns the <see cref="ElementSource"/> 
    ''' </summary>
    <Undoable(Mode.None)>
    Public ReadOnly Property ElementList As ObjectList(Of T)
        Get
            ' Returns the live inner list, not a copy. Edits made through it raise this
            ' collection's CollectionChanged just like edits made here.
            Return MyBase.ElementSource
        End Get
    End Property
#End Region

#Region "Sorting"
    ''' <summary>
    ''' Calls the Sort method of <see cref="ElementSource" />. Raises the events <see cref="CollectionSorting" /> and <see cref="CollectionSorted" />.
    ''' </summary>
    Public Sub [Sort](ByVal comparer As System.Collections.Generic.IComparer(Of T)) Implements IObjectCollection(Of T).Sort
        ' Fire event CollectionSorting
        RaiseEvent CollectionSorting(Me, New EventArgs)

        ' Sort
        MyBase.ElementSource.Sort(comparer)

        ' Fire event CollectionSorted
        RaiseEvent CollectionSorted(Me, New EventArgs)
    End Sub
#End Region

#Region "IChangeTracking"
    ''' <summary>
    ''' Lists all added objects
    ''' </summary>
    Private ReadOnly Property AddedItems As System.Collections.ObjectModel.ReadOnlyCollection(Of T) Implements IChangeTrackingList(Of T).AddedItems
        Get
            ' Private, so outside callers still reach the public base property. This member only
            ' satisfies IChangeTrackingList.
            Return MyBase.AddedItems
        End Get
    End Property

    ''' <summary>
    ''' Lists all deleted objects
    ''' </summary>
    Private ReadOnly Property DeletedItems As System.Collections.ObjectModel.ReadOnlyCollection(Of T) Implements IChangeTrackingList(Of T).DeletedItems
        Get
            ' Same as AddedItems: this member exists only for the interface and forwards to the
            ' base property.
            Return MyBase.DeletedItems
        End Get
    End Property
#End Region

#Region "IList / ICollection"

    ''' <summary>
    ''' Clears all items of the collection
    ''' </summary>
    Public Sub Clear() Implements IObjectCollection(Of T).Clear
        Me.ElementSource.Clear()
    End Sub


    ''' <summary>
    ''' Add an item
    ''' </summary>
    Public Sub Add(ByVal item As T) Implements IObjectCollection(Of T).Add
        Me.ElementSource.Add(item)
    End Sub

    ''' <summary>
    ''' Add a number of items
    ''' </summary>
    Public Sub AddRange(ByVal elements As System.Collections.Generic.IEnumerable(Of T)) Implements IObjectCollection(Of T).AddRange
        For Each aItem As T In elements
            ' Items are added one at a time, so each raises its own CollectionChanged. If one add
            ' throws, the items before it remain in the list.
            Me.ElementSource.Add(aItem)
        Next aItem
    End Sub

    ''' <summary>
    ''' Prüft, ob item enthalten ist
    ''' </summary>
    Public Function Contains(ByVal item As T) As Boolean Implements IObjectCollection(Of T).Contains
        Return Me.ElementSource.Contains(item)
    End Function

    ''' <summary>
    ''' Kopiert die Elemente der Liste in ein Array
    ''' </summary>
    Public Sub CopyTo(ByVal array As T(), ByVal arrayIndex As Integer) Implements IObjectCollection(Of T).CopyTo
        Me.ElementSource.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' Anzahl der Elemente in der Liste
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IObjectCollection(Of T).Count
        Get
            Return Me.ElementSource.Count
        End Get
    End Property

    ''' <summary>
    ''' Verschiebt ein Objekt an die angegebene Position
    ''' </summary>
    ''' <param name="oldIndex">bisherige Position</param>
    ''' <param name="newIndex">neue Position</param>
    Public Sub Move(ByVal oldIndex As Integer, ByVal newIndex As Integer)
        Me.ElementSource.Move(oldIndex, newIndex)
    End Sub

    ''' <summary>
    ''' Suche die Position des Objektes
    ''' </summary>
    Public Function IndexOf(ByVal item As T) As Integer Implements IObjectCollection(Of T).IndexOf
        Return Me.ElementSource.IndexOf(item)
    End Function

    ''' <summary>
    ''' Fügt ein Objekt an einer bestimmten Position ein.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements IObjectCollection(Of T).Insert
        Me.ElementSource.Insert(index, item)
    End Sub

    ''' <summary>
    ''' Gibt ein Objekt anhand seiner Position zurück
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As T Implements IObjectCollection(Of T).Item
        Get
            Return Me.ElementSource(index)
        End Get
        Set(ByVal value As T)
            ' Replaces the element at that position in the inner list, with the same index rules
            ' as ObjectList.
            Me.ElementSource(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Löscht ein Objekt aus der Liste
    ''' </summary>
    Public Function Remove(ByVal item As T) As Boolean Implements IObjectCollection(Of T).Remove
        Return Me.ElementSource.Remove(item)
    End Function

    ''' <summary>
    ''' Löscht ein Element aus der Liste
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer) Implements IObjectCollection(Of T).RemoveAt
        Me.ElementSource.RemoveAt(index)
    End Sub
#End Region

    '''<summary>
    ''' Verschiebt das angegebene Element aufgrund der Angabe dahinter zu verschiebende Element
    ''' </summary>
    ''' <param name="item">Element, das verschoben werden muss</param>
    ''' <param name="afterItem">Objekt, hinter welches verschoben wird</param>
    Public Sub MoveAfter(ByVal item As T, ByVal afterItem As T) Implements IObjectCollection(Of T).MoveAfter
        Me.ElementSource.MoveAfter(item, afterItem)
    End Sub

    '''<summary>
    ''' Verschiebt das angegebene Element vor das angegebene Element
    ''' </summary>
    ''' <param name="item">Element, das verschoben werden muss</param>
    ''' <param name="beforeItem">Objekt, vor welches verschoben wird</param>
    Public Sub MoveBefore(ByVal item As T, ByVal beforeItem As T) Implements IObjectCollection(Of T).MoveBefore
        Me.ElementSource.MoveBefore(item, beforeItem)
    End Sub

    ''' <summary>
    ''' Moves the object in the list
    ''' </summary>
    ''' <param name="item">Item to be moved</param>
    Public Sub MoveDown(ByVal item As T) Implements IObjectCollection(Of T).MoveDown
        Me.ElementSource.MoveDown(item)
    End Sub

    ''' <summary>
    ''' Moves an object in the list one position up
    ''' </summary>
    ''' <param name="item">Item to be moved</param>
    Public Sub MoveUp(ByVal item As T) Implements IObjectCollection(Of T).MoveUp
        Me.ElementSource.MoveUp(item)
    End Sub

    ''' <summary>
    ''' Items in the delete items list will not be removed from the delete list
    ''' </summary>
    Public Sub BeginManageDeletedItems() Implements IObjectCollection(Of T).BeginManageDeletedItems
        Me.ElementSource.BeginManageDeletedItems()
    End Sub

    ''' <summary>
    ''' End to disable the deleted items list
    ''' </summary>
    Public Sub EndManageDeletedItems() Implements IObjectCollection(Of T).EndManageDeletedItems
        Me.ElementSource.EndManageDeletedItems()
    End Sub

    ''' <summary>
    ''' Determines whether the PositionNumbers of a NumberedObject is automatically set or not.
    ''' </summary>
    ''' <remarks>Only has an effect, if the collection contains only NumberedObjects!</remarks>
    Public Property AutoManagePositionNumber As Boolean Implements IObjectCollection(Of T).AutoManagePositionNumber
        Get
            ' The setting is stored in the inner list, not in this object, so replacing
            ' ElementSource also replaces this value.
            Return Me.ElementSource.AutoManagePositionNumber
        End Get
        Set(value As Boolean)
            Me.SetProperty(Me.ElementSource.AutoManagePositionNumber, value)
        End Set
    End Property

End Class

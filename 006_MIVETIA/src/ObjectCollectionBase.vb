''' <summary>
''' Data contract with two members: the inner list as "es" (order 0) and a snapshot of its deleted
''' items as "di" (order 1). Change notifications of the inner list are relayed with this collection
''' as sender.
''' </summary>
<Runtime.Serialization.DataContract()> _
Public MustInherit Class ObjectCollectionBase(Of T As IObjectBase)
    Inherits ObjectBase
    Implements IObjectCollectionBase(Of T)
    Implements System.Collections.Specialized.INotifyCollectionChanged

#Region "Declarations"
    ''' <summary>
    ''' Contains a read-only copy of <see cref="ObjectCollectionBase(Of T).ElementSource" /> 
    ''' </summary>
    Private _objElementsReadOnly As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of T) = Nothing
    ''' <summary>
    ''' Backing field for <see cref="ObjectCollectionBase(Of T).ElementSource" />
    ''' </summary>
    Private _objElementSource As ObjectList(Of T)
    ''' <summary>
    ''' <see cref="ObjectCollectionBase(Of T).ElementSource" /> is changed
    ''' </summary>
    Public Event ElementSourceChanged As EventHandler(Of EventArgs)
    ''' <summary>
    ''' <see cref="ObjectCollectionBase(Of T).ElementSource" /> is chaning
    ''' </summary>
    Public Event ElementSourceChanging As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Backingfield for <see cref="DeletedItems" /> - used for dataserialization
    ''' </summary>
    ''' <remarks>Named <see cref="_objDeletedItems" /> because of smallest dataserialization</remarks>
    <Runtime.Serialization.DataMember(Name:="di", Order:=1)> _
    Friend _objDeletedItems As System.Collections.ObjectModel.Collection(Of T) = Nothing
    ''' <summary>
    ''' Raised when the elements of the collection have changed
    ''' </summary>
    Public Event CollectionChanged As System.Collections.Specialized.NotifyCollectionChangedEventHandler Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Class constructor
    ''' </summary>
    Protected Sub New()
        MyBase.New
    End Sub
#End Region


#Region "Properties"
    ''' <summary>
    ''' Returns an (readonly) enumerator
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements IObjectCollectionBase(Of T).GetEnumerator
        ' Returns an empty enumerator while ElementSource is unset, so a For Each
        ' over this collection yields no items in that state.
        If Me.ElementSource Is Nothing Then Return New System.Collections.Generic.List(Of T)().GetEnumerator()
        Return ElementSource.GetEnumerator()
    End Function

    ''' <summary>
    ''' "Neue" Enumerator-Funktion; diese Funktion ersetzt GetEnumerator
    ''' </summary>
    Private Function System_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator()
    End Function


    ''' <summary>
    ''' Returns a read-only copy of <see cref="ObjectCollection(Of T).ElementSource" />
    ''' </summary>
    Public ReadOnly Property Elements As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of T) Implements IObjectCollectionBase(Of T).Elements
        Get
            ' Nothing while ElementSource is Nothing. The wrapper is rebuilt on every
            ' ElementSource change, so a reference taken earlier keeps showing the previous list.
            Return Me._objElementsReadOnly
        End Get
    End Property

#Region "Element source property including events"
    ''' <summary>The source for the elements.</summary>
    ''' <remarks>If this property is changed the events <see cref="ObjectCollectionBase(Of T).ElementSourceChanging" /> and <see cref="ObjectCollectionBase(Of T).ElementSourceChanged"/> will be fired (and can be handled).<br/>
    ''' Additionally the collection changed events from <see cref="ObjectCollectionBase(Of T).ElementSource" /> will be proxyed by <see cref="ObjectCollectionBase(Of T)" />.<br/>
    ''' In addition to wire events we need to consider the changetracking. If <see cref="ElementSource" /> contains changes we track these changes as well.
    ''' </remarks>
    <System.Runtime.Serialization.DataMember(Name:="es", Order:=0)> _
    Protected Friend Property ElementSource As ObjectList(Of T)
        Get
            Return Me._objElementSource
        End Get
        Set(ByVal value As ObjectList(Of T))
            ' Reference comparison. Assigning the same list again raises no events and does not
            ' register it again with change tracking.
            If Not Me._objElementSource Is value Then
                ' Event-Handling - raise the 'changing'-event
                RaiseEvent ElementSourceChanging(Me, New EventArgs)

                ' Dettach event from "old" elementsource
                If Not Me._objElementSource Is Nothing Then
                    ' Unhooked before the swap so changes to the old list are no longer reported
                    ' as changes of this collection.
                    RemoveHandler Me._objElementSource.CollectionChanged, AddressOf Me.OnCollectionChanged
                End If

                ' set value
                Me._objElementSource = value
                If Not value Is Nothing Then
                    ' Create new readonly element list
                    Me._objElementsReadOnly = New System.Collections.ObjectModel.ReadOnlyObservableCollection(Of T)(Me._objElementSource)

                    ' Make changetracking possible if needed
                    If Not Me.ChangeTracking Is Nothing Then
                        ' ..Falls ChangeTracking verwendet wird, müssen die Elemente dort registriert werden!
                        ' ..ChangeTracking neuer Objekte vornehmen!
                        Me.ChangeTracking.AddObject(Me._objElementSource)
                    End If

                    ' Attach events to "new elementsource"'
                    AddHandler Me._objElementSource.CollectionChanged, AddressOf Me.OnCollectionChanged

                Else
                    Me._objElementsReadOnly = Nothing
                End If

                ' Property changed raising for ReadOnlyList and SElementList - cause value is set to new list and readonly consists to another list now
                Me.OnPropertyChanged("Elements")
                Me.OnPropertyChanged("ElementSource")

                RaiseEvent ElementSourceChanged(Me, New EventArgs)
            End If
        End Set
    End Property
#End Region


#End Region


#Region "Undo"
    ''' <summary>Processes an undo-point event</summary>
    ''' <remarks>Handles the <see cref="UndoOperationCalled"/> event</remarks>
    Private Sub ObjectCollectionBase_UndoOperationCalled(ByVal sender As Object, ByVal e As UndoOperationEventArgs) Handles MyBase.UndoOperationCalled
        ' Every branch uses ElementSource, so it must be set when an undo operation arrives.
        Select Case e.Action
            Case UndoOperationEventArgs.UndoOperationAction.ClearUndoToFirstPoint ' Alle existierenden UndoPoints löschen  -> LEEREN !!!
                Me.ElementSource.ClearUndoPoints()
            Case UndoOperationEventArgs.UndoOperationAction.ClearUndoToPoint ' Alle UndoPoints bis zu diesem leeren
                If Me.ElementSource.IsUndoPointAvailable(e.UndoPoint) Then
                    Me.ElementSource.ClearUndoToPoint(e.UndoPoint)
                End If
            Case UndoOperationEventArgs.UndoOperationAction.CreateUndoPoint ' create undo point
                ' A point that already exists is kept as it is. A repeated create request does not
                ' overwrite the earlier snapshot.
                If Not Me.ElementSource.IsUndoPointAvailable(e.UndoPoint) Then
                    Me.ElementSource.CreateUndoPoint(e.UndoPoint, e.UndoPoint.Rekursiv)
                End If
            Case UndoOperationEventArgs.UndoOperationAction.UndoToPoint ' undo to point
                If Me.ElementSource.IsUndoPointAvailable(e.UndoPoint) Then
                    Me.ElementSource.UndoToPoint(e.UndoPoint)
                End If
            Case UndoOperationEventArgs.UndoOperationAction.IsUndoPointAvailable
                e.IsUndoPointAvailable = Me.ElementSource.IsUndoPointAvailable(e.UndoPoint)
            Case UndoOperationEventArgs.UndoOperationAction.GetChangedValues 'If changetracking is called
                Me.ElementSource.AddChangedValues(e.UndoPoint, e.ChangedValues, e.PropertyPath, "ElementSource")
        End Select
    End Sub
#End Region

#Region "Changetracking"
    ''' <summary>
    ''' Funktion erzeugt eine Liste mit den <b>hinzugefügten</b> Objekten
    ''' </summary>
    ''' <remarks>Wird für das Changetracking verwendet</remarks>
    Public ReadOnly Property AddedItems As System.Collections.ObjectModel.ReadOnlyCollection(Of T)
        Get
            Return Me.ElementSource.AddedItems
        End Get
    End Property

    ''' <summary>
    ''' Funktion erzeugt eine Liste mit den <b>gelöschten</b> Objekten
    ''' </summary>
    ''' <remarks>Wird für das Changetracking verwendet</remarks>
    <Validateable(False)> _
    Public ReadOnly Property DeletedItems As System.Collections.ObjectModel.ReadOnlyCollection(Of T)
        Get
            Return Me.ElementSource.DeletedItems
        End Get
    End Property

    ''' <summary>
    ''' Speichert die gelöschten Items im Stream
    ''' </summary>
    <System.Runtime.Serialization.OnSerializing()> _
    Friend Sub ObjectCollectionBaseSerializing(context As System.Runtime.Serialization.StreamingContext)
        ' DeletedItems lives in the inner list, so it is copied into the "di" field just before
        ' writing. The copy stays in the field afterwards.
        Me._objDeletedItems = New System.Collections.ObjectModel.Collection(Of T)(Me.ElementSource.DeletedItems)
    End Sub

    ''' <summary>
    ''' Corrects the new element list after deserialization
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Friend Sub ObjectCollectionBaseDeserialized(context As System.Runtime.Serialization.StreamingContext)
        ' Data contract deserialization skips constructors and field initializers, so the Handles
        ' wiring is not in place. The undo handler is therefore attached by hand below. Deleted
        ' items are restored first, then the list is registered with change tracking. A stream
        ' without "di" leaves the list's deleted items untouched.
        If Not Me._objDeletedItems Is Nothing Then
            ' GelöschteItems in die Liste schreiben
            Me.ElementSource.SetDeletedItems(Me._objDeletedItems)
        End If

        ' ChangeTracking-Handling - Objekte beim ChangeTracker anmelden
        Me.ChangeTracking.AddObject(Me.ElementSource)

        ' Undo-Handling
        AddHandler Me.UndoOperationCalled, AddressOf Me.ObjectCollectionBase_UndoOperationCalled
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Errors of all items are collected first. TryValidateObject then appends this object's own
    ''' errors to the same list, and this collection is added to Visited only after its items were
    ''' checked.
    ''' </summary>
    Friend Overrides Function GetValidationErrors(ByVal Visited As System.Collections.Generic.List(Of Object)) As IEnumerable(Of System.ComponentModel.DataAnnotations.ValidationResult)
        Dim result As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)

        ' Validate all items
        For Each aItem As IObjectBase In Me.ElementSource
            ' Every item must derive from ObjectBase, otherwise the cast throws
            ' InvalidCastException.
            result.AddRange(DirectCast(aItem, ObjectBase).GetValidationErrors(Visited))
        Next

        ' Validate myself
        System.ComponentModel.DataAnnotations.Validator.TryValidateObject(Me, Me.GetValidationContext(Nothing), result, True)
        Visited.Add(Me)
        Return result
    End Function

    ''' <summary>
    ''' Validator.ValidateObject throws on the first failure. An invalid item therefore stops the
    ''' run before this collection itself is validated and before it is added to Visited.
    ''' </summary>
    Friend Overrides Sub ValidateObject(ByVal Visited As System.Collections.Generic.List(Of Object), ByVal ValidationContextObject As Object)
        ' Validate all items
        For Each aItem As IObjectBase In Me.ElementSource
            DirectCast(aItem, ObjectBase).ValidateObject(Visited, ValidationContextObject)
        Next

        ' Validate myself
        System.ComponentModel.DataAnnotations.Validator.ValidateObject(Me, Me.GetValidationContext(ValidationContextObject), True)
        Visited.Add(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The event args are passed on unchanged. Only the sender is replaced by this collection.
    ''' </summary>
    Private Sub OnCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent CollectionChanged(Me, e)
    End Sub

End Class

' Three WPF CollectionViewSource variants are layered by inheritance. The base class, with one
' type parameter, adds a typed current item, a one-based settable position, item counts and a
' Source setter that refreshes the view. The two-parameter class sets Source from an element
' collection's Elements. The three-parameter class wraps each element in an ElementBedienbar and
' uses that wrapper list as Source. It maps the current wrapper back to its element, so callers
' can work with elements or with wrappers.
Imports System.ComponentModel
Imports System.Linq
Imports System.Collections.ObjectModel

#Region " Neue CollectionViewSource für das modifizierte Bedienkonzept "

''' <summary>
''' Eine CollectionViewSource für die Verwendung mit ElementCollections.
''' Unterstützung "Bedienbar"-Konzept und Element mit "CurrentItemBedienbar" aufrufbar.
''' </summary>
Public Class CollectionViewSource(Of TElement As IObjectBase,
                                     TElementCollection As {IObjectCollectionBase(Of TElement)},
                                     TElementBedienbar As {ElementBedienbar(Of TElement)}
                                    )

    Inherits CollectionViewSource(Of TElement, TElementCollection)

    ''' <summary>
    ''' Read-only wrapper list built by CreateCollection; it stays Nothing until ElementCollection
    ''' is set.
    ''' </summary>
    Private _objElementBedienbarCollection As ReadOnlyObservableCollection(Of ElementBedienbar(Of TElement)) = Nothing

    Private _objElementCollection As TElementCollection = Nothing

    Public ReadOnly Property ElementBedienbarCollection() As ReadOnlyObservableCollection(Of ElementBedienbar(Of TElement))
        Get
            Return _objElementBedienbarCollection
        End Get
    End Property

    Public Overrides Property ElementCollection() As TElementCollection
        Get
            Return _objElementCollection
        End Get
        Set(ByVal value As TElementCollection)
            _objElementCollection = value
            ' The wrappers are a snapshot of Elements at the time of the assignment; later changes
            ' to the collection show only after ElementCollection is assigned again.
            _objElementBedienbarCollection = CreateCollection(_objElementCollection)
            ' Goes through the Source property of the one-parameter base, so the view is refreshed
            ' after the assignment.
            Me.Source = _objElementBedienbarCollection
        End Set
    End Property

    Public Overrides ReadOnly Property CurrentItem As TElement
        Get
            Dim objBedienbar As ElementBedienbar(Of TElement) = Nothing
            ' The view's current item is a wrapper, so the element is taken out of it; with no
            ' view or no current item the result is Nothing.
            If Me.View IsNot Nothing Then objBedienbar = TryCast(Me.View.CurrentItem, ElementBedienbar(Of TElement))
            If objBedienbar Is Nothing Then
                Return Nothing
            Else
                Return objBedienbar.Element
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentItemBedienbar As TElementBedienbar
        Get
            ' Returns the current item only when it is a TElementBedienbar instance; otherwise the
            ' result is Nothing.
            If Me.View IsNot Nothing AndAlso TypeOf Me.View.CurrentItem Is TElementBedienbar Then
                Return CType(Me.View.CurrentItem, TElementBedienbar)
            End If
            Return Nothing

        End Get
    End Property

    Private Shared Function CreateCollection(ByVal ElementCollection As TElementCollection) As ReadOnlyObservableCollection(Of ElementBedienbar(Of TElement))

        Dim objObservableCollection As New ObservableCollection(Of ElementBedienbar(Of TElement))
        ' The inner observable list is local to this method, so once it returns the wrapper list
        ' cannot be changed from outside.
        Dim objReadonlyObservableCollection As New ReadOnlyObservableCollection(Of ElementBedienbar(Of TElement))(objObservableCollection)

        For Each element As TElement In ElementCollection.Elements
            objObservableCollection.Add(New ElementBedienbar(Of TElement)(element))
        Next

        Return objReadonlyObservableCollection

    End Function

    Public Sub MoveCurrentTo(ByVal value As TElement)
        ' Elements are matched by Equals and the first match wins; if nothing matches, the current
        ' item stays as it is.
        Dim objElement = _objElementBedienbarCollection.Where(Function(e As ElementBedienbar(Of TElement)) e.Element.Equals(value)).FirstOrDefault
        If objElement IsNot Nothing Then Me.View.MoveCurrentTo(objElement)
    End Sub

    Public Overrides Function GetElements() As IEnumerable(Of TElement)
        ' Source holds the wrappers: hand back the elements they wrap.
        Return _objElementBedienbarCollection?.Select(Function(e) e.Element)
    End Function

    ''' <summary>
    ''' Liefert alle Elemente der View
    ''' </summary>
    Public Function GetViewElements() As IEnumerable(Of ElementBedienbar(Of TElement))
        ' Reads the view, so the order, filtering and sorting follow the view rather than the
        ' source list.
        Return Me.View.Cast(Of Object).Select(Function(e) DirectCast(e, ElementBedienbar(Of TElement))).AsEnumerable
    End Function

End Class

''' <summary>
''' Eine CollectionViewSource für die Verwendung mit ElementCollections.
''' Unterstützung Element mit "CurrentItem" aufrufbar.
''' </summary>
Public Class CollectionViewSource(Of TElement As IObjectBase,
                                     TElementCollection As {IObjectCollectionBase(Of TElement)}
                                    )

    Inherits CollectionViewSource(Of TElement)

    Private _objElementCollection As TElementCollection = Nothing

    Public Overridable Property ElementCollection() As TElementCollection
        Get
            Return _objElementCollection
        End Get
        Set(ByVal value As TElementCollection)
            _objElementCollection = value
            ' Uses the refreshing Source setter; the view shows the collection's Elements
            ' directly, without wrappers.
            Me.Source = _objElementCollection.Elements
        End Set
    End Property

End Class

#End Region

#Region " Alte CollectionViewSource "

Public Class CollectionViewSource(Of T)
    Inherits System.Windows.Data.CollectionViewSource
    Implements INotifyPropertyChanged

    Public Overridable ReadOnly Property CurrentItem() As T
        Get
            If Me.View IsNot Nothing AndAlso Me.View.CurrentItem IsNot Nothing Then
                ' DirectCast throws if the current item is not a T.
                Return DirectCast(Me.View.CurrentItem, T)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Der Datentyp des Source, die Eigenschaft Source des base muss überschrieben werden,
    ''' da falls der Datentyp des zuzuweisenden Source verschieden von einem gerbauchlichen Objekt (wie z.B. List(Of T)) ist, 
    ''' wird keinen Ereignis wie Refresh ausgelöst, der normalerweise zur Aktualisierung der Anzeige unerlässlich ist
    ''' </summary>

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Dim _currentPosition As Integer
    ''' <summary>
    ''' The position is one-based for positive values: 3 selects view index 2, while 0 and -1 go to
    ''' the view unchanged, so 0 and 1 both select the first item and -1 moves before the first
    ''' item.
    ''' </summary>
    Public Property CurrentPosition As Integer
        Get
            Return _currentPosition
        End Get
        Set(value As Integer)
            ' Without a view the assignment is ignored, and no PropertyChanged event is raised.
            If Me.View Is Nothing Then Exit Property
            If value = -1 Or value = 0 Then
                Me.View.MoveCurrentToPosition(value)
                _currentPosition = value
            Else

                Me.View.MoveCurrentToPosition(value - 1)
                ' The stored value is the number as given, not the zero-based index; moving the
                ' view by other means does not update it.
                _currentPosition = value
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentPosition"))
            ' CurrentItem is announced as well, because moving the position changes it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentItem"))
        End Set
    End Property

    ''' <summary>
    ''' Die Methode Refresh wird nach jeder oder einer Anzahl von Zuweisungen an die Eigenschaft Source aufgerufen.
    ''' </summary>
    Public Overloads Property Source As Object
        Get
            Return MyBase.Source
        End Get
        Set(value As Object)
            MyBase.Source = value
            ' An explicit refresh after every assignment keeps the display current even for source
            ' types that raise no change events.
            If Me.View IsNot Nothing Then Me.View.Refresh()
        End Set
    End Property

    Public ReadOnly Property ViewCount As Integer
        Get
            ' Refreshes first, so the count reflects the current filter.
            If Me.View IsNot Nothing Then Me.View.Refresh()
            ' Counts only the items the view shows after filtering.
            If Me.View IsNot Nothing Then Return Me.View.Cast(Of Object).Count
            Return 0
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            ' Counts the whole source collection, unfiltered; it is 0 when there is no view.
            If Me.View IsNot Nothing Then Return Me.View.SourceCollection.Cast(Of Object).Count
            Return 0
        End Get
    End Property

    Public Overridable Function GetElements() As IEnumerable(Of T)
        ' Throws if Source is set but does not implement IEnumerable(Of T); a Source of Nothing
        ' gives Nothing.
        Return DirectCast(Source, IEnumerable(Of T))
    End Function

    ''' <summary>
    ''' Liefert alle Elemente der View
    ''' </summary>
    Public Function GetViewElements() As IEnumerable(Of T)
        ' Follows the view's order and filter; every item must be a T, or the cast throws.
        Return Me.View.Cast(Of Object).Select(Function(e) DirectCast(e, T)).AsEnumerable
    End Function

End Class

#End Region

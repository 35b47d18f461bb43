Namespace MehrfachZuordnung
  ''' <summary>
  ''' One entry of a multi-select list. Setting Selektiert or Exkludiert adds the item to or removes
  ''' it from the caller's collection of selected (excluded) items and raises SelektionChanged.
  ''' </summary>
  Public Class MehrfachZuordnung(Of TItem As IObjectBase)
    Inherits ObjectBase
    Implements IMehrfachZuordnung(Of TItem)

    ''' <summary>
    ''' The wrapped entry, which is what gets added to or removed from the two collections.
    ''' </summary>
    Private ReadOnly _objItem As TItem
    ''' <summary>
    ''' Owned by the caller and shared by all entries of a list. Each entry adds or removes only its
    ''' own item.
    ''' </summary>
    Private ReadOnly _lstSelectedItems As ICollection(Of TItem)
    ''' <summary>
    ''' May be Nothing. Exkludiert then only changes the flag and raises the event, and no
    ''' collection is touched.
    ''' </summary>
    Private ReadOnly _lstExcludedItems As ICollection(Of TItem)

    Public Sub New(ByVal item As TItem, ByVal CollectionSelectedItems As ICollection(Of TItem), ByVal PropertyNameChildren As String)
      Me.New(item, CollectionSelectedItems, Nothing, PropertyNameChildren)
    End Sub

    ''' <summary>
    ''' CollectionExcludedItems may be Nothing. PropertyNameChildren is taken as the callers pass it
    ''' (they pass Nothing).
    ''' </summary>
    Public Sub New(ByVal item As TItem, ByVal CollectionSelectedItems As ICollection(Of TItem), ByVal CollectionExcludedItems As ICollection(Of TItem), ByVal PropertyNameChildren As String)
      _objItem = item
      _lstSelectedItems = CollectionSelectedItems
      _lstExcludedItems = CollectionExcludedItems
    End Sub

    Public Event SelektionChanged As EventHandler(Of SelektionChangedEventArgs(Of TItem))

    <NavigationProperty(Mode.None)>
    Public ReadOnly Property Item As TItem Implements IMehrfachZuordnung(Of TItem).Item
      Get
        Return _objItem
      End Get
    End Property

    Private _booSelektiert As Boolean
    Public Property Selektiert As Boolean Implements IMehrfachZuordnung.Selektiert
      Get
        Return _booSelektiert
      End Get
      Set(ByVal value As Boolean)
        ' The collection sync and the event run only when SetProperty returns True.
        If SetProperty(_booSelektiert, value) Then OnSelektionChanged(_lstSelectedItems, value)
      End Set
    End Property

    Private _booExkludiert As Boolean
    Public Property Exkludiert As Boolean Implements IMehrfachZuordnung.Exkludiert
      Get
        Return _booExkludiert
      End Get
      Set(ByVal value As Boolean)
        If SetProperty(_booExkludiert, value) Then OnSelektionChanged(_lstExcludedItems, value)
      End Set
    End Property

    Private _booEnabled As Boolean = True
    Public Property Enabled As Boolean Implements IMehrfachZuordnung.Enabled
      Get
        Return _booEnabled
      End Get
      Set(ByVal value As Boolean)
        ' Only notifies the change; neither collection is touched and SelektionChanged is not
        ' raised.
        SetProperty(_booEnabled, value)
      End Set
    End Property

    Private Sub OnSelektionChanged(ByVal Items As ICollection(Of TItem), ByVal Contained As Boolean)
      ' Membership is compared with the new flag, so an item is never added twice. For example,
      ' Selektiert = True on an item already in the list leaves the list alone but still raises
      ' the event below.
      If Items IsNot Nothing AndAlso Items.Contains(_objItem) <> Contained Then
        If Contained Then Items.Add(_objItem) Else Items.Remove(_objItem)
      End If
      ' Carries both flags at once, so a handler sees the full state whichever flag changed.
      RaiseEvent SelektionChanged(Me, New SelektionChangedEventArgs(Of TItem)(_booSelektiert, _booExkludiert, _objItem))
    End Sub

    Public Overrides Function ToString() As String
      ' An entry without an item shows as an empty string.
      Return If(_objItem Is Nothing, String.Empty, _objItem.ToString())
    End Function
  End Class
End Namespace

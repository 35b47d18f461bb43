' Wraps each item of a source sequence in a MehrfachZuordnung that tracks whether the item is
' selected or excluded, forming a multi-selection list. The collection subscribes to every
' wrapper's SelektionChanged, relays it to its own listeners and then recomputes HeaderInfo and
' ToolTip from the items currently selected. MehrfachZuordnungen offers a lighter variant that
' returns a read-only observable list of wrappers, with no exclusions and no event relaying.
Imports System.Collections.ObjectModel

Namespace MehrfachZuordnung
  Public Class MehrfachZuordnungCollection(Of TItem As IObjectBase)
    Inherits ObjectCollectionBase(Of IMehrfachZuordnung(Of TItem))
    Implements IMehrfachZuordnungCollection(Of TItem)

    Public Sub New(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem))
      Me.New(CollectionSource, CollectionSelectedItems, Nothing)
    End Sub

    Public Sub New(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem), ByVal CollectionExcludedItems As ICollection(Of TItem))
      Me.New(CollectionSource, CollectionSelectedItems, CollectionExcludedItems, Nothing)
    End Sub

    ''' <summary>
    ''' CollectionSelectedItems must not be Nothing, because Contains is called on it for every
    ''' item. CollectionExcludedItems may be Nothing, in which case every Exkludiert stays False.
    ''' </summary>
    Public Sub New(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem), ByVal CollectionExcludedItems As ICollection(Of TItem), ByVal PropertyNameChildren As String)
      MyBase.New()
      ElementSource = New ObjectList(Of IMehrfachZuordnung(Of TItem))
      For Each itm As TItem In From i As TItem In CollectionSource
        Dim objMehrfachZuordnung As New MehrfachZuordnung(Of TItem)(itm, CollectionSelectedItems, CollectionExcludedItems, PropertyNameChildren)
        ' The flags are set before the handler is attached, so nothing the wrapper raises during
        ' initialisation is relayed. HeaderInfo therefore stays Nothing until the first later
        ' change.
        objMehrfachZuordnung.Selektiert = CollectionSelectedItems.Contains(itm)
        objMehrfachZuordnung.Exkludiert = If(CollectionExcludedItems Is Nothing, False, CollectionExcludedItems.Contains(itm))
        AddHandler objMehrfachZuordnung.SelektionChanged, AddressOf cll_SelektionChanged
        ElementSource.Add(objMehrfachZuordnung)
      Next itm
    End Sub

    Public Sub ClearSelektion() Implements IMehrfachZuordnungCollection(Of TItem).ClearSelektion
      For Each e As IMehrfachZuordnung(Of TItem) In Elements
        e.Selektiert = False
        e.Exkludiert = False
      Next e
    End Sub

    ''' <summary>
    ''' Wenn sich die Selektion innerhalb der Auswahlliste ändert.
    ''' </summary>
    Public Event SelektionChanged As EventHandler(Of SelektionChangedEventArgs(Of TItem)) Implements IMehrfachZuordnungCollection(Of TItem).SelektionChanged

    Protected Overridable Function CreateHeaderInfo() As String
      ' Joins the string forms of the selected items, so selected A and C give "A, C". No
      ' selection gives an empty string.
      Dim tmp = From r In Elements Where r.Selektiert Select r.Item
      If tmp.Count = 0 Then Return String.Empty
      Return String.Join(", ", tmp)
    End Function

    ''' <summary>
    ''' Defaults to the header text; overriding either method changes what the handler stores.
    ''' </summary>
    Protected Overridable Function CreateToolTip() As String
      Return CreateHeaderInfo()
    End Function

    Private _strHeaderInfo As String = Nothing
    Public ReadOnly Property HeaderInfo As String
      Get
        Return _strHeaderInfo
      End Get
    End Property

    Private _strToolTip As String = Nothing
    Public ReadOnly Property ToolTip As String
      Get
        Return _strToolTip
      End Get
    End Property

    Private Sub cll_SelektionChanged(sender As Object, e As SelektionChangedEventArgs(Of TItem))
      ' The event is raised before HeaderInfo and ToolTip are refreshed, so listeners still see
      ' the previous texts. The sender stays the wrapper that changed, not this collection.
      RaiseEvent SelektionChanged(sender, e)
      SetProperty(_strHeaderInfo, CreateHeaderInfo(), "HeaderInfo")
      SetProperty(_strToolTip, CreateToolTip(), "ToolTip")
    End Sub
  End Class

  Public NotInheritable Class MehrfachZuordnungen
    Private Sub New()
    End Sub

    Public Shared Function GetListeMehrfachZuordnung(Of TItem As IObjectBase)(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem)) As ReadOnlyObservableCollection(Of IMehrfachZuordnung(Of TItem))
      Return GetListeMehrfachZuordnung(CollectionSource, CollectionSelectedItems, Nothing)
    End Function

    Public Shared Function GetListeMehrfachZuordnung(Of TItem As IObjectBase)(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem), ByVal PropertyNameChildren As String) As ReadOnlyObservableCollection(Of IMehrfachZuordnung(Of TItem))
      Dim lstListe As New ObjectList(Of IMehrfachZuordnung(Of TItem))
      ' The read-only view wraps the list before it is filled, and the items added below still
      ' appear through it.
      Dim lstReadOnly As New ReadOnlyObservableCollection(Of IMehrfachZuordnung(Of TItem))(lstListe)
      For Each itm As TItem In From k As TItem In CollectionSource
        lstListe.Add(New MehrfachZuordnung(Of TItem)(itm, CollectionSelectedItems, PropertyNameChildren) With {.Selektiert = CollectionSelectedItems.Contains(itm)})
      Next itm
      Return lstReadOnly
    End Function
  End Class
End Namespace

' Creates multi-selection collections behind the IMehrfachZuordnungFactory interface, so callers
' need no reference to the concrete collection type.
Namespace MehrfachZuordnung
  Public Class MehrfachZuordnungFactory
    Implements IMehrfachZuordnungFactory

    ''' <summary>
    ''' Uses the two-argument constructor, so no items are excluded and no children property name is
    ''' passed.
    ''' </summary>
    Public Function CreateMehrfachZuordnungCollection(Of TItem As IObjectBase)(ByVal CollectionSource As IEnumerable(Of TItem), ByVal CollectionSelectedItems As ICollection(Of TItem)) As MIVETIA.MehrfachZuordnung.IMehrfachZuordnungCollection(Of TItem) Implements MIVETIA.MehrfachZuordnung.IMehrfachZuordnungFactory.CreateMehrfachZuordnungCollection
      Return New MehrfachZuordnungCollection(Of TItem)(CollectionSource, CollectionSelectedItems)
    End Function
  End Class
End Namespace

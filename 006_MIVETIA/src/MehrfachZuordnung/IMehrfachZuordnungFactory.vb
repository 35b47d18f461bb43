' Factory that builds an IMehrfachZuordnungCollection from source items and a collection of
' already selected items.
Namespace MehrfachZuordnung
Public Interface IMehrfachZuordnungFactory
    Function CreateMehrfachZuordnungCollection(Of TItem As IObjectBase)(CollectionSource As IEnumerable(Of TItem), CollectionSelectedItems As ICollection(Of TItem)) As IMehrfachZuordnungCollection(Of TItem)
End Interface
End Namespace

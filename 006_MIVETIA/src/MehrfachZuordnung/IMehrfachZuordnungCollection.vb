' Collection of MehrfachZuordnung items with ClearSelektion and a SelektionChanged event typed by
' TItem.
Namespace MehrfachZuordnung
Public Interface IMehrfachZuordnungCollection(Of TItem As IObjectBase)
    Inherits IObjectCollectionBase(Of IMehrfachZuordnung(Of TItem))

    Sub ClearSelektion()

    Event SelektionChanged As EventHandler(Of SelektionChangedEventArgs(Of TItem))

End Interface
End Namespace

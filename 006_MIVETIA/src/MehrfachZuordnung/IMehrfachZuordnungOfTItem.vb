Namespace MehrfachZuordnung
''' <summary>
''' One selectable entry that wraps an item of the source list.
''' </summary>
Public Interface IMehrfachZuordnung(Of TItem As IObjectBase)
    Inherits IMehrfachZuordnung, IObjectBase

    ReadOnly Property Item As TItem

End Interface
End Namespace

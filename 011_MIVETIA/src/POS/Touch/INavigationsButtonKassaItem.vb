' Node in a tree of choices: Parent links up, Children holds nested nodes, and Checked is the only
' settable member. The CheckedChanged and KassenAuswahlTextChanged events let listeners react to
' changes. INavigationsButton.KassenAuswahl exposes a collection of these items.
Namespace POS.Touch
    Public Interface INavigationsButtonKassaItem

        Event CheckedChanged As EventHandler(Of EventArgs)
        Event KassenAuswahlTextChanged As EventHandler(Of EventArgs)

        Property Checked As Boolean

        ReadOnly Property Text As String

        ReadOnly Property KassenAuswahlText As String

        ReadOnly Property BelegkreisID As Long

        ReadOnly Property FiliallagerID As Long
        ''' <summary>
        ''' ParentNode für Kassen
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property Parent As INavigationsButtonKassaItem
        ''' <summary>
        ''' ChildrenNodes für Belegkreise / Kassen
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property Children As ObjectModel.ObservableCollection(Of INavigationsButtonKassaItem)

    End Interface
End Namespace

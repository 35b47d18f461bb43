' One node of the product-group tree, with a parent, read-only children and a Checked state.
' ToProduktButton turns the node into a grid button. CheckedChanged and AuswahlTextChanged report
' changes to Checked and AuswahlText.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IWarengruppenAuswahlItem
        Inherits IObjectBase

        Function GetFarbeRoot() As Integer

        ReadOnly Property Parent As IWarengruppenAuswahlItem

        Function ToProduktButton() As IProduktButton

        ReadOnly Property ID As Long
        ReadOnly Property ArtikelgruppenID As Long
        ReadOnly Property UntergruppenID As Long
        ReadOnly Property Gruppe As Boolean

        Property Text As String
        Property Farbe As Integer
        ReadOnly Property Nummer As String

        ReadOnly Property DefaultText As String

        ReadOnly Property AnzeigeText As String

        ReadOnly Property Children As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem)

        Property Checked As Boolean
        ReadOnly Property AuswahlText As String

        Event CheckedChanged As EventHandler(Of EventArgs)
        Event AuswahlTextChanged As EventHandler(Of EventArgs)
    End Interface

End Namespace

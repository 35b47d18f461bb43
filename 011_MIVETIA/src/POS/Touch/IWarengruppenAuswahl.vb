' Builds the product-group tree. AddRootWarengruppe adds a top-level group and AddWarengruppe adds
' one under a given parent; both return an item. GetItem looks an item up by ID, and
' GetWarengruppenUebersichtButtons yields the overview buttons.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IWarengruppenAuswahl


        Function GetWarengruppenUebersichtButtons() As IEnumerable(Of IProduktButton)

        Function AddWarengruppe(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, Parent As IWarengruppenAuswahlItem, ArtikelgruppenID As Long, UntergruppenID As Long) As IWarengruppenAuswahlItem

        Function AddRootWarengruppe(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, ArtikelgruppenID As Long, UntergruppenID As Long) As IWarengruppenAuswahlItem

        ReadOnly Property RootItems As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem)

        Function GetItem(ID As Long) As IWarengruppenAuswahlItem
    End Interface

End Namespace

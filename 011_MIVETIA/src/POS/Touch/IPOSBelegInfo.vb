' Summarises a stored receipt for a selection list. Identity, number, amounts, customer and date
' are read-only, while selection, storno flags and Kennzeichen can be set.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IPOSBelegInfo
        Inherits IObjectBase

        ReadOnly Property BelegID As Long
        ReadOnly Property Nummer As String
        ReadOnly Property GesamtSumme As Decimal
        ReadOnly Property AnzeigeBetrag As Decimal
        ReadOnly Property Kunde As String
        ReadOnly Property Datum As Date
        Property Auswahl As Boolean
        Property BereitsStorniert As Boolean
        Property IstStornoBeleg As Boolean
        Property Kennzeichen As Integer

        Event AuswahlChanged As EventHandler(Of EventArgs)


    End Interface

End Namespace

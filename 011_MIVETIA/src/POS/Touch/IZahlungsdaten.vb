' One payment on a receipt: its means of payment and text are read-only, its amount is settable,
' and CheckAnzeigeText takes the receipt type.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IZahlungsdaten
        Inherits IObjectBase

        ReadOnly Property ZahlungsmittelType As ZahlungsmittelType

        ReadOnly Property Text As String

        Property Betrag As Decimal

        Sub CheckAnzeigeText(Belegart As BelegArtType)
    End Interface

End Namespace

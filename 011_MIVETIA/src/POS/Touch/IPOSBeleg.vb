' Describes a till receipt: its type, totals, discount, storno and print flags, plus its positions
' and payments. Positions and payments are exposed as read-only observable collections. Callers
' can bind to them but must change them through AddPosition, RemovePosition, AddZahlung and
' RemoveZahlungen.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IPOSBeleg
        Inherits IObjectBase

        Property Belegart As BelegArtType
        ReadOnly Property ZahlungsdatenAnzeigen As Boolean

        Property GesamtSumme As Decimal
        Property GesamtMenge As Decimal
        Property AnzahlPositionen As Integer
        Property RabattArt As RabattArt
        Property RabattSatz As Decimal
        Property Zwischensumme As Decimal
        Property TextRabatt As String
        Property RabattBetrag As Decimal
        Property Wiederholen As Boolean
        Property StornoInfo As String
        Property IstStornoBeleg As Boolean
        Property AusdruckAlsKopie As Boolean
        Property BelegInfo As String


        Sub RemovePosition(Position As IPOSPosition)
        Sub AddPosition(Position As IPOSPosition)


        ReadOnly Property Positionen As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IPOSPosition)


        ''' <summary>
        ''' Read-only, so the open amount comes from the implementation and cannot be set.
        ''' </summary>
        ReadOnly Property OffenerBetrag As Decimal

        ReadOnly Property Zahlungsdaten As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IZahlungsdaten)
        ReadOnly Property ZahlungenVorhanden As Boolean

        ReadOnly Property ZahlungsdatenAbschlussAusdruckAnzeigen As Boolean

        Sub AddZahlung(Betrag As Decimal, Text As String, Type As ZahlungsmittelType)
        ''' <summary>
        ''' Removes payments as a whole; the interface offers no way to remove a single payment.
        ''' </summary>
        Sub RemoveZahlungen()

        Event PositionAdded As EventHandler(Of System.EventArgs)


    End Interface

End Namespace

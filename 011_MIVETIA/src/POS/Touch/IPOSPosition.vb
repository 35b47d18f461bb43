Imports MIVETIA.POS.Touch

Namespace POS.Touch


    ''' <summary>
    ''' One line item on a receipt.
    ''' </summary>
    Public Interface IPOSPosition
        Inherits IObjectBase

        Property PosIndex As Integer
        Property ProduktNummer As String
        Property ProduktID As Long
        Property Menge As Decimal
        ''' <summary>
        ''' Preis is Nullable, so a line can exist without a price; code that reads it must handle
        ''' Nothing.
        ''' </summary>
        Property Preis As Nullable(Of Decimal)
        Property PreisValue As Decimal
        Property PreisVorhanden As Boolean

        Property PreisEinheit As Decimal
        Property Betrag As Decimal

        Property Text As String
        Property RabattArt As RabattArt
        Property RabattSatz As Decimal
        Property NurText As Boolean
        Event NurTextChanged As EventHandler(Of EventArgs)

        ReadOnly Property AnzeigeBetrag As Decimal

        ReadOnly Property RabattBetrag As Decimal
        ReadOnly Property TextMenge As String
        ReadOnly Property TextRabatt As String

        ReadOnly Property PlatzhalterNeu As Boolean
        ReadOnly Property TABLETMengePlusMinusMoeglich As Boolean
        Property Lagerstand As Decimal
        Property DB As Decimal
        Sub ResetPlatzhalter()
        Property GeparktePosition As Boolean
        Property LieferscheinPosition As Boolean

        ''' <summary>
        ''' Marks a scale item; KontoID, ArtikelgruppenID and UntergruppenID below are, per their
        ''' summaries, only needed when this is set.
        ''' </summary>
        Property WaagenArtikel As Boolean
        ''' <summary>
        ''' Wird für die WaagenArtikel benötigt. Die WaagenArtikel gehören immer einer Kreditor. Dieser muss gekennzeichnet werden um die Berechnung korrekt anzupassen.
        ''' </summary>
        Property KontoID As Long
        ''' <summary>
        ''' Wird für die WaagenArtikel benötigt. Die WaagenArtikel haben ein Preisgruppenzuordnung.
        ''' </summary>
        Property ArtikelgruppenID As Long
        ''' <summary>
        ''' Wird für die WaagenArtikel benötigt. Die WaagenArtikel haben ein Preisgruppenzuordnung.
        ''' </summary>
        Property UntergruppenID As Long

    End Interface

End Namespace

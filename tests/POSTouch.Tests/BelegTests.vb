''' <summary>
''' A receipt as the till fills it: positions priced with the till's settings, the totals the
''' receipt adds up, and the payment rows (change and amount still open).
''' </summary>
Public Class BelegTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It replaces the
    ''' static settings shared by all POSPosition objects and resets the formatter. This matters
    ''' because PositionsbetragMitPreiseinheitUndKassenrundung changes RundenBetrag on that shared
    ''' object.
    ''' </summary>
    Public Sub New()
        POSPosition.EinstellungenKassa = New EinstellungenKassa With {.RundenBetrag = RundenWert.None, .AnzahlKommaMenge = 3, .AnzahlKommaPreis = 2}
        POSBelegFormatter.AnzahlKommaMenge = 3
        POSBelegFormatter.AnzahlKommaPreis = 2
    End Sub

    ''' <summary>
    ''' Every position gets the same text, so only quantity, price and price unit vary between
    ''' tests.
    ''' </summary>
    Private Shared Function Position(Menge As Decimal, Preis As Decimal, Optional PreisEinheit As Decimal = 0) As POSPosition
        Return New POSPosition With {.Menge = Menge, .Preis = Preis, .PreisEinheit = PreisEinheit, .Text = "Artikel"}
    End Function

    <Fact>
    Public Sub PositionsbetragMitPreiseinheitUndKassenrundung()
        ' With a price unit of 100, 250 pieces at 4.00 give 250 / 100 × 4 = 10. The next line
        ' expects 4.68, not the 4.69 that rounding the exact product 2 × 2.344 = 4.688 would give.
        Assert.Equal(10D, Position(250, 4D, 100).AnzeigeBetrag)
        Assert.Equal(4.68D, Position(2, 2.344D).AnzeigeBetrag)
        ' The same position displays 4.70 with 10-cent rounding and 5 with whole-euro rounding.
        POSPosition.EinstellungenKassa.RundenBetrag = RundenWert.Cent_10
        Assert.Equal(4.7D, Position(2, 2.344D).AnzeigeBetrag)
        POSPosition.EinstellungenKassa.RundenBetrag = RundenWert.Ganze_Euro
        Assert.Equal(5D, Position(2, 2.344D).AnzeigeBetrag)
    End Sub

    <Fact>
    Public Sub BelegSummiertPositionenUndRabatte()
        Dim objBeleg As New POSBeleg
        objBeleg.AddPosition(Position(2, 5D))
        Dim objRabattiert = Position(1, 10D)
        objRabattiert.RabattArt = RabattArt.Prozent
        objRabattiert.RabattSatz = 10
        objBeleg.AddPosition(objRabattiert)
        ' A 10 % discount on 1 × 10 gives a Betrag of 9 and a negative RabattBetrag of -1. The
        ' receipt total of 19 is 2 × 5 plus that 9.
        Assert.Equal(9D, objRabattiert.Betrag)
        Assert.Equal(-1D, objRabattiert.RabattBetrag)
        Assert.Equal(2, objBeleg.AnzahlPositionen)
        Assert.Equal(3D, objBeleg.GesamtMenge)
        Assert.Equal(19D, objBeleg.GesamtSumme)

        ' The receipt discount is taken from the Zwischensumme of 19: 10 % is -1.90, leaving
        ' 17.10.
        objBeleg.RabattArt = RabattArt.Prozent
        objBeleg.RabattSatz = 10
        Assert.Equal(19D, objBeleg.Zwischensumme)
        Assert.Equal(-1.9D, objBeleg.RabattBetrag)
        Assert.Equal(17.1D, objBeleg.GesamtSumme)

        ' The quantity is changed after the position was added, and the receipt's sums follow: 2 ×
        ' 5 + 2 × 9 = 28, less 10 % = 25.20. After removal only the 10 is left, less 10 % = 9.
        objRabattiert.Menge = 2
        Assert.Equal(28D, objBeleg.Zwischensumme)
        Assert.Equal(25.2D, objBeleg.GesamtSumme)
        objBeleg.RemovePosition(objRabattiert)
        Assert.Equal(1, objBeleg.AnzahlPositionen)
        Assert.Equal(9D, objBeleg.GesamtSumme)
    End Sub

    <Fact>
    Public Sub OffenerBetragUndRetourgeld()
        Dim objBeleg As New POSBeleg
        objBeleg.AddPosition(Position(2, 8.9D))
        objBeleg.AddZahlung(15D, "Bar", ZahlungsmittelType.Bargeld)
        ' 2 × 8.90 = 17.80, less the 15 paid, leaves 2.80 open. That amount appears both as
        ' OffenerBetrag and in the open-amount payment row, and there is no change yet.
        Assert.Equal(2.8D, objBeleg.OffenerBetrag)
        Assert.Equal(2.8D, objBeleg.ItemOffenerBetrag.Betrag)
        Assert.Equal(0D, objBeleg.ItemRetourgeld.Betrag)

        ' The expected change of 2.20 is 20 − 17.80. Three rows are expected: one payment, change
        ' and the open amount. So the 20 takes the place of the earlier 15 rather than adding to
        ' it.
        objBeleg.AddZahlung(20D, "Bar", ZahlungsmittelType.Bargeld)
        Assert.Equal(0D, objBeleg.ItemOffenerBetrag.Betrag)
        Assert.Equal(2.2D, objBeleg.ItemRetourgeld.Betrag)
        Assert.Equal(3, objBeleg.Zahlungsdaten.Count)
    End Sub

    <Fact>
    Public Sub ZahlungenZuruecksetzenBehaeltGutscheineBeimWiederholen()
        Dim objBeleg As New POSBeleg
        objBeleg.AddPosition(Position(1, 30D))
        objBeleg.AddZahlung(10D, "Gutschein", ZahlungsmittelType.Gutschein)
        objBeleg.AddZahlung(5D, "Bar", ZahlungsmittelType.Bargeld)
        ' Without Wiederholen, the reset leaves no payments on the receipt.
        objBeleg.RemoveZahlungen()
        Assert.False(objBeleg.ZahlungenVorhanden)

        ' With Wiederholen set, the voucher survives the reset and the cash does not. The
        ' remaining rows are voucher, change and open amount, in that order, and 30 − 10 leaves 20
        ' open.
        objBeleg.Wiederholen = True
        objBeleg.AddZahlung(10D, "Gutschein", ZahlungsmittelType.Gutschein)
        objBeleg.AddZahlung(5D, "Bar", ZahlungsmittelType.Bargeld)
        objBeleg.RemoveZahlungen()
        Assert.Equal({ZahlungsmittelType.Gutschein, ZahlungsmittelType.Retourgeld, ZahlungsmittelType.OffenerBetrag}, objBeleg.Zahlungsdaten.Select(Function(z) z.ZahlungsmittelType).ToArray())
        Assert.Equal(20D, objBeleg.OffenerBetrag)
    End Sub

End Class

Imports System.ComponentModel.DataAnnotations
Imports MIVETIA.POS.Fakt32.Client

''' <summary>
''' Cash movements of the till (vouchers, cash in and out, day closing) and the tablet's table areas on the register's client,
''' as POSClient32 joins them, without a database.
''' </summary>
Public Class KassaTests

    ''' <summary>
    ''' A fresh client per test instance keeps settings that single tests switch on, such as
    ''' KassabuchVerwenden and TabletModusHochformat, out of the other tests.
    ''' </summary>
    Private ReadOnly _objClient As New POSClient32

    Public Sub New()
        ' The host sets the till's settings by path, as it sets any client value.
        CType(_objClient, IPOSClient32).SetValue("EinstellungenKassa", New EinstellungenKassa)
    End Sub

    <Fact>
    Public Sub WertgutscheinBetragIstAnzahlMalWert()
        ' The amount is 3 × 20 = 60, and a count of zero gives 0.
        Dim objGutschein As New AusgabeWertgutschein(_objClient) With {.Anzahl = 3, .Wert = 20D}
        Assert.Equal(60D, objGutschein.Betrag)
        objGutschein.Anzahl = 0
        Assert.Equal(0D, objGutschein.Betrag)
    End Sub

    <Fact>
    Public Async Function BarEinlageEntnahmeVerlangtArtBetragUndText() As Task
        Dim objBewegung As New BarEinlageEntnahme(_objClient) With {.Betrag = 50D}
        ' The save is awaited three times with one flaw each time. The first has no kind, the
        ' second a zero amount, the third a one-character text. Each must fail as a
        ' ValidationException whose message names that flaw.
        Dim ex = Await Assert.ThrowsAsync(Of ValidationException)(Function() objBewegung.BarEinlageEntnahmeSpeichern())
        Assert.Contains("Einlage oder Entnahme", ex.Message)

        objBewegung.ArtBetrag = ArtBetrag.Bareinlage
        ' Choosing the kind fills Text with a default beginning with "Bareinlage ", so the text
        ' must be overwritten by hand to test the length check.
        Assert.StartsWith("Bareinlage ", objBewegung.Text)
        objBewegung.Betrag = 0D
        ex = Await Assert.ThrowsAsync(Of ValidationException)(Function() objBewegung.BarEinlageEntnahmeSpeichern())
        Assert.Contains("Betrag", ex.Message)

        objBewegung.Betrag = 50D
        objBewegung.Text = "x"
        ex = Await Assert.ThrowsAsync(Of ValidationException)(Function() objBewegung.BarEinlageEntnahmeSpeichern())
        Assert.Contains("min. 2 Stellen", ex.Message)
    End Function

    <Fact>
    Public Sub TagesabschlussDifferenzIstGezaehltMinusErwartet()
        ' The difference is the counted minus the expected amount: 95 − 100 = −5 and 102.50 − 100
        ' = 2.50.
        Dim objAbschluss As New Tagesabschluss(_objClient) With {.SollKassastand = 100D}
        objAbschluss.IstKassastand = 95D
        Assert.Equal(-5D, objAbschluss.KassastandDifferenz)
        objAbschluss.IstKassastand = 102.5D
        Assert.Equal(2.5D, objAbschluss.KassastandDifferenz)

        ' With the cash book in use but not active, no difference is shown.
        _objClient.EinstellungenKassa.KassabuchVerwenden = True
        objAbschluss.IstKassastand = 90D
        Assert.Equal(0D, objAbschluss.KassastandDifferenz)
    End Sub

    <Fact>
    Public Sub TagesabschlussDifferenzNachAktivierenDesKassabuchs()
        ' Once KassabuchAktiv is set, 90 against 100 gives −10 again.
        _objClient.EinstellungenKassa.KassabuchVerwenden = True
        Dim objAbschluss As New Tagesabschluss(_objClient) With {.SollKassastand = 100D, .IstKassastand = 90D}
        objAbschluss.KassabuchAktiv = True
        Assert.Equal(-10D, objAbschluss.KassastandDifferenz)
    End Sub

    <Fact>
    Public Sub TischbereicheWerdenSeitenweiseGezeigt()
        Dim objPark = _objClient.ParkFunktion
        For i = 1 To 5
            objPark.TischBereiche.Add(New TischBereich(4, "Bereich " & i, i, 1, Nothing))
        Next
        Dim objViewer = objPark.TabletTischBereicheViewer
        objViewer.Initialize()
        ' A width of three buttons plus 10 fits three areas per page. Five areas make 2 pages:
        ' areas 1–3, then 4–5, and paging forward is disabled on the last page.
        objViewer.SetActualSize(3 * objViewer.ButtonWidth + 10)
        Assert.Equal(2, objViewer.PageCount)
        Assert.Equal({"Bereich 1", "Bereich 2", "Bereich 3"}, objViewer.TischBereicheCurrentPage.Select(Function(b) b.Bezeichnung).ToArray())
        objViewer.NextPage()
        Assert.Equal({"Bereich 4", "Bereich 5"}, objViewer.TischBereicheCurrentPage.Select(Function(b) b.Bezeichnung).ToArray())
        Assert.False(objViewer.NextPageEnabled)

        ' Adding a sixth area sends the viewer back to page 1. Six areas at three per page still
        ' make 2 pages.
        objPark.TischBereiche.Add(New TischBereich(4, "Bereich 6", 6, 1, Nothing))
        Assert.Equal(1, objViewer.PageNumber)
        Assert.Equal(2, objViewer.PageCount)
    End Sub

    <Fact>
    Public Sub TischeBleibenAufDerGeblaettertenSeiteBisZumBereichswechsel()
        Dim objPark = _objClient.ParkFunktion
        ' As the expected pages show, the first argument is the number of tables and the fourth
        ' the first table number.
        objPark.AktuellerTischBereich = New TischBereich(5, "Saal", 1, 1, Nothing)
        ' Two tables a page (130 x 80 buttons in landscape): 5 tables give 3 pages.
        objPark.TischeViewer.SetActualSize(2 * 130 + 10, 80 + 10)
        ' After one NextPage, page 2 (pages count from 1) holds tables 3 and 4.
        objPark.TischeViewer.NextPage()
        Assert.Equal(2, objPark.TischeViewer.PageNumber)
        Assert.Equal({3, 4}, objPark.TischeViewer.TischeCurrentPage.Select(Function(t) t.Nummer).ToArray())

        ' Changing the current area returns TischeViewer to page 1. The new area's tables begin at
        ' its own first number, 11.
        objPark.AktuellerTischBereich = New TischBereich(3, "Garten", 2, 11, Nothing)
        Assert.Equal(1, objPark.TischeViewer.PageNumber)
        Assert.Equal({11, 12}, objPark.TischeViewer.TischeCurrentPage.Select(Function(t) t.Nummer).ToArray())
        ' The moving screen pages the same area (one table a page while it has no size).
        Assert.Equal(3, objPark.UmparkenTischeViewer.PageCount)
    End Sub

    <Fact>
    Public Sub GeparktePositionMitBruchmengeZaehltBisNullZurueck()
        ' Three decrements from 2.5 stop at 0 rather than going negative. Uebernehmen turns False,
        ' and the displayed quantity stays the full 2.5.
        Dim objPosition As New GeparktePosition(1, 2.5D, "100", "Käse", 0D, True)
        For i = 1 To 3
            objPosition.MengeUebernahmeVerringern()
        Next
        Assert.Equal(0D, objPosition.MengeUebernehmen)
        Assert.False(objPosition.Uebernehmen)
        Assert.Equal(2.5D, objPosition.TabletViewAnzeigeMenge)
    End Sub

    <Fact>
    Public Sub AdminModusOhneNavigationsButtonsZeigtPlus()
        ' Even with no buttons added, admin mode yields exactly one button, labelled "+".
        Dim objButtons As New NavigationsButtonsCollection
        objButtons.AdminModus = True
        Assert.Equal("+", Assert.Single(objButtons).Text)
    End Sub

    <Fact>
    Public Sub TischeImHochformatVorDerGroesseEinTischJeSeite()
        ' In portrait mode, before any size is set, there is one table per page. Three tables give
        ' three pages, and the first holds table 1.
        _objClient.EinstellungenKassa.TabletModusHochformat = True
        Dim objPark = _objClient.ParkFunktion
        objPark.AktuellerTischBereich = New TischBereich(3, "Saal", 1, 1, Nothing)
        Assert.Equal(3, objPark.TischeViewer.PageCount)
        Assert.Equal({1}, objPark.TischeViewer.TischeCurrentPage.Select(Function(t) t.Nummer).ToArray())
    End Sub

    <Fact>
    Public Sub ProduktButtonLoeschenSetztPlatzhalterAufDenListenplatz()
        ' Portrait tablet mode keeps the buttons unpadded: the deleted one's slot is list index 0, not 5.
        _objClient.EinstellungenKassa.TabletModusHochformat = True
        ' Deleting the first stored button keeps its PositionIndex 5 but turns its Type into
        ' Platzhalter. The list keeps its three entries in the same order.
        Dim objViewer As New ProduktButtonViewer(ButtonSizeType.Small, _objClient.EinstellungenKassa)
        objViewer.AddProduktButtons({5, 6, 7}.Select(Function(i) New ProduktButton With {.PositionIndex = i, .Type = ProduktButtonType.Produkt}).ToList())
        objViewer.ProduktButtonLoeschen(objViewer.ProduktButtons(0))
        Assert.Equal({5, 6, 7}, objViewer.ProduktButtons.Select(Function(b) b.PositionIndex).ToArray())
        Assert.Equal(ProduktButtonType.Platzhalter, objViewer.ProduktButtons(0).Type)

        ' A padded slot of the page is not stored: deleting it leaves the list as it is.
        objViewer.SetActualSize(300, 150)
        ' The count staying at 3 shows that nothing was added to or removed from the stored list.
        objViewer.ProduktButtonLoeschen(objViewer.ProduktButtonsCurrentPage.Last)
        Assert.Equal(3, objViewer.ProduktButtons.Count)
    End Sub

End Class

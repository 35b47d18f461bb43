''' <summary>
''' The refusals the jobs rest on: a closing that would leave the drawer negative, a closed day,
''' an unknown product, a customer with a delivery block.
''' </summary>
<Collection("Kassa")>
Public Class FehlerTests

    Private Shared Sub KeinAbschluss(k As Kassa, Meldung As String)
        Threading.Thread.Sleep(1000)
        Assert.Null(k.Erwarte(EventDataType.BelegAbschliessen, 0))
        Assert.Contains(k.Meldungen, Function(m) m.Contains(Meldung))
    End Sub

    <Fact>
    Public Sub Rueckgabe_UeberKassastand_WirdAbgelehnt()
        Dim k As New Kassa()
        k.Eingabe(FunktionsType.MengeEingeben, "-30")
        k.Eingabe(FunktionsType.ProduktEingeben, "300")
        k.Bezahlen("")
        KeinAbschluss(k, "Minus-Kassastand")

        ' A withdrawal beyond the drawer (float 100) is refused the same way.
        Dim Bar = k.POS.BarEinlageEntnahme
        Bar.ArtBetrag = ArtBetrag.Barentnahme
        Bar.Betrag = 150D
        Bar.Text = "Entnahme"
        Assert.False(CBool(k.Aufruf("BarEinlageEntnahme.BarEinlageEntnahmeSpeichern")))
        Assert.Null(k.Erwarte(EventDataType.BarEinlageEntnahme, 0))
    End Sub

    <Fact>
    Public Sub AbgeschlossenerTag_NimmtKeineBelegeMehr()
        Dim k As New Kassa("INSERT INTO BewegungenKassa (BelegkreisID, Datum, Kennzeichen) VALUES (1, @heute, 9);")
        Assert.True(CBool(k.Client.GetValue("TagAbgeschlossen")))
        k.Eingabe(FunktionsType.ProduktEingeben, "100")
        k.Bezahlen("5")
        KeinAbschluss(k, "bereits abgeschlossen")

        ' Cash in/out is refused too: the dialog stays open.
        Dim Bar = k.POS.BarEinlageEntnahme
        Bar.ArtBetrag = ArtBetrag.Bareinlage
        Bar.Betrag = 10D
        Bar.Text = "Einlage"
        Assert.False(CBool(k.Aufruf("BarEinlageEntnahme.BarEinlageEntnahmeSpeichern")))
    End Sub

    <Fact>
    Public Sub UnbekanntesProdukt_WirdGemeldet()
        Dim k As New Kassa()
        k.Eingabe(FunktionsType.ProduktEingeben, "999")
        Assert.Equal(0, CType(k.Client.GetValue("Beleg"), IPOSBeleg).AnzahlPositionen)
        Assert.Contains(k.Meldungen, Function(m) m.Contains("999"))
    End Sub

    <Fact>
    Public Sub KundeMitLiefersperre_WirdNichtUebernommen()
        Dim k As New Kassa()
        Dim Suche = CType(k.Aufruf("CreateKundeSuchenClient"), KundeSuchenClient)
        Suche.FilterKundenSuche.Ort = "Graz"
        Suche.KundenSucheStarten().Wait()
        k.Aufruf("KundeAuswaehlen", Suche.Treffer.Single(), False)
        Assert.Null(k.Client.GetValue("Kunde"))
        Assert.Contains(k.Meldungen, Function(m) m.Contains("Liefersperre"))
    End Sub

End Class

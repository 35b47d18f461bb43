''' <summary>
''' One test per register job, through the host's entries (IPOSTouchUserControl, IPOSClient32)
''' against MariaDB.
''' </summary>
<Collection("Kassa")>
Public Class JobTests

    <Fact>
    Public Sub Verkauf_ZweiProdukteMitMengeUndRabatt()
        ' Each test builds its own Kassa. The Collection attribute puts these tests in one xUnit
        ' collection, so they never run in parallel with each other against the shared database.
        Dim k As New Kassa()
        ' The first group's products show on the product keys; one by key, one on the keypad.
        k.Aufruf("ProduktButtonGewaehlt", k.POS.ProduktButtonViewer.ProduktButtons.First(Function(b) b.Nummer = "300"))
        ' The quantity is entered before product 100, so it applies to that product. The 10 %
        ' discount entered next also lands on that last position.
        k.Eingabe(FunktionsType.MengeEingeben, "2")
        k.Eingabe(FunktionsType.ProduktEingeben, "100")
        k.Eingabe(FunktionsType.PositionsRabattProzent, "10")
        Dim Beleg = CType(k.Client.GetValue("Beleg"), IPOSBeleg)
        Assert.Equal(2, Beleg.AnzahlPositionen)
        Assert.Equal(2D, Beleg.Positionen(1).Menge)
        ' Product 300 costs 4.50 (the card-payment test) and 300 plus 100 totals 7.70, so product
        ' 100 costs 3.20. The total is 4.50 + 2 × 3.20 × 0.90 = 10.26, so the discount reduced
        ' only the second position.
        Assert.Equal(10.26D, Beleg.GesamtSumme)
        ' Each of the two positions raises its own closing event.
        Assert.Equal(2, k.Events.Where(Function(e) e.Item1 = EventDataType.PositionAbschliessen).Count())
    End Sub

    <Fact>
    Public Sub Zahlung_MitRetourgeld_BelegAbgeschlossen()
        Dim k As New Kassa()
        k.Eingabe(FunktionsType.ProduktEingeben, "300")
        k.Eingabe(FunktionsType.ProduktEingeben, "100")
        ' Tendering 10 for a 7.70 total leaves 10 − 7.70 = 2.30 change, booked as a separate
        ' Retourgeld payment line.
        k.Bezahlen("10")
        Dim Daten = CType(k.Erwarte(EventDataType.BelegAbschliessen), BelegAbschlussDaten)
        Assert.NotNull(Daten)
        Assert.Equal(7.7D, Daten.Beleg.GesamtSumme)
        Assert.Equal(2.3D, Daten.Beleg.Zahlungsdaten.First(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Retourgeld).Betrag)
        ' A closed receipt cannot be edited. NeuerBarverkauf starts an empty receipt, as the count
        ' of zero shows.
        Assert.False(CBool(k.Client.GetValue("Belegbearbeitung_erlaubt")))
        k.Aufruf("NeuerBarverkauf")
        Assert.Equal(0, CType(k.Client.GetValue("Beleg"), IPOSBeleg).AnzahlPositionen)
    End Sub

    <Fact>
    Public Sub Parken_UndWiederaufnehmen()
        Dim k As New Kassa()
        k.Eingabe(FunktionsType.ProduktEingeben, "200")
        ' Called here with False to park. The take-up below calls it with True.
        k.Aufruf("ParkFunktion.ParkenAktivieren", False)
        ' As the park window: the empty table's key hands its new bon, "Parken" finishes.
        k.Aufruf("ParkFunktion.GeparkterBonGewaehlt", k.POS.ParkFunktion.AktuellerTischBereich.Tische(1).GeparkterBon)
        k.Aufruf("ParkFunktion.ParkenFertigstellen", False)
        Dim Park = CType(k.Erwarte(EventDataType.PositionenParken), ParkDaten)
        Assert.Equal(2, Park.Bon.TischNummer)
        Assert.Equal("Tee", Park.Beleg.Positionen(0).Text)
        ' Parking moves the positions out of the current receipt, leaving it empty.
        Assert.Equal(0, CType(k.Client.GetValue("Beleg"), IPOSBeleg).AnzahlPositionen)

        ' The host has written the bon; taking it up brings its position back.
        Kassa.Ausfuehren(Kassa.Datenbank, "INSERT INTO POSGeparkteBons (ID, AnzahlPositionen, BenutzerID, Betrag, TischBereichID, TischNummer, Text) VALUES (5, 1, 2, 2.8, 1, 2, 'Tisch 2');
            INSERT INTO POSGeparktePositionen (BonID, PosIndex, Menge, Text, ArtikelID) VALUES (5, 1, 1, 'Tee', 2)")
        ' The bon inserted with ID 5 at table 2 now appears as the parked bon of Tische(1).
        k.Aufruf("ParkFunktion.ParkenAktivieren", True)
        Dim Bon = k.POS.ParkFunktion.AktuellerTischBereich.Tische(1).GeparkterBon
        k.Aufruf("ParkFunktion.GeparkterBonGewaehlt", Bon)
        ' "Aufnehmen" takes the whole bon.
        k.Aufruf("ParkFunktion.ChangeAuswahlAlle", True)
        ' Finishing with all positions selected brings the bon's one position into the receipt.
        ' The position is marked as having been parked.
        k.Aufruf("ParkFunktion.ParkenFertigstellen", False)
        Dim Beleg = CType(k.Client.GetValue("Beleg"), IPOSBeleg)
        Assert.Equal(2.8D, Beleg.GesamtSumme)
        Assert.True(Beleg.Positionen(0).GeparktePosition)
        ' The host is then asked to delete the parked positions of bon 5, passed as a one-element
        ' Long array.
        Assert.Equal(New Long() {5}, CType(k.Erwarte(EventDataType.GeparktePositionenLoeschen), Long()))
    End Sub

    <Fact>
    Public Sub Umparken_AufFreienTisch()
        Dim k As New Kassa()
        ' The values 5, 1, 2, 1, 2 fill @1 to @5 in order: bon 5 on table area 1, table 2, at the
        ' index-1 table below.
        Kassa.Ausfuehren(Kassa.Datenbank, "INSERT INTO POSGeparkteBons (ID, AnzahlPositionen, BenutzerID, TischBereichID, TischNummer) VALUES (@1, @2, @3, @4, @5)", 5, 1, 2, 1, 2)
        k.Aufruf("ParkFunktion.ParkenAktivieren", True)
        Dim Tische = k.POS.ParkFunktion.AktuellerTischBereich.Tische
        k.Aufruf("ParkFunktion.GeparkterBonGewaehlt", Tische(1).GeparkterBon)
        ' The moving window: the free table 3 chosen, then Speichern, which closes when the move was sent.
        k.Client.SetValue("ParkFunktion.UmparkenSelectedBon", Tische(2).GeparkterBon)
        ' MethodInvoke32 takes its arguments as an array, so the window's closing flag comes back
        ' in Parameter(0). True means the move was sent.
        Dim Parameter As Object() = {False}
        k.Client.MethodInvoke32("ParkFunktion.UmparkenFertigstellen", 1, Parameter)
        Assert.True(CBool(Parameter(0)))
        Dim Park = CType(k.Erwarte(EventDataType.PositionenParken), ParkDaten)
        Assert.Equal(5L, Park.Bon.ID)
        ' The target was Tische(2), the third table, so the move goes to table 3.
        Assert.Equal(3, Park.UmparkenNach.TischNummer)
    End Sub

    <Fact>
    Public Sub Tagesabschluss_SollKassastandUndAbschluss()
        Dim k As New Kassa("INSERT INTO BewegungenKassa (BelegkreisID, Datum, Kennzeichen, Betrag) VALUES (1, @heute, 5, 50), (1, @heute, 4, 20);")
        k.Aufruf("OnTagesabschluss", POSClientBase.ArtTagesabschluss.Anzeigen)
        Dim Tagesabschluss = k.POS.Tagesabschluss
        Dim Ende = Date.Now.AddSeconds(5)
        ' The closing screen fills in asynchronously. The loop polls every 50 ms for up to 5
        ' seconds; on timeout the assertions that follow fail.
        Do While Not Tagesabschluss.Anzeigen AndAlso Date.Now < Ende
            Threading.Thread.Sleep(50)
        Loop
        Assert.Equal(130D, Tagesabschluss.SollKassastand)
        ' The screen's count field and button are enabled: the count typed, the button pressed.
        Assert.True(Tagesabschluss.IstKassastandEnabled)
        Assert.True(Tagesabschluss.ButtonBedienbar)
        ' The counted amount equals the expected 130, so the closing runs with no difference.
        Tagesabschluss.IstKassastand = 130D
        Assert.True(CBool(k.Aufruf("Tagesabschluss.TagesabschlussDurchfuehren")))
        Dim Daten = CType(k.Erwarte(EventDataType.Tagesabschluss), TagesabschlussDaten)
        Assert.Equal(130D, Daten.IstKassastand)
        ' After the closing the day counts as closed. A closed day refuses further receipts, which
        ' the error tests check.
        Assert.True(CBool(k.Client.GetValue("TagAbgeschlossen")))
    End Sub

    <Fact>
    Public Sub BarEinlageEntnahme_AnDenHost()
        Dim k As New Kassa()
        Dim Bar = k.POS.BarEinlageEntnahme
        Bar.ArtBetrag = ArtBetrag.Bareinlage
        Bar.Betrag = 25D
        Bar.Text = "Einlage"
        ' Saving returns True and the host receives the amount and its kind unchanged.
        Assert.True(CBool(k.Aufruf("BarEinlageEntnahme.BarEinlageEntnahmeSpeichern")))
        Dim Daten = CType(k.Erwarte(EventDataType.BarEinlageEntnahme), BarbewegungDaten)
        Assert.Equal(25D, Daten.Betrag)
        Assert.Equal(ArtBetrag.Bareinlage, Daten.ArtBetrag)
    End Sub

    <Fact>
    Public Sub Wertgutschein_BezahltUndAnDenHost()
        Dim k As New Kassa()
        ' Two vouchers at 10 each come to 20. The payment below covers that amount exactly in
        ' cash.
        k.POS.AusgabeWertgutschein.Anzahl = 2
        k.POS.AusgabeWertgutschein.Wert = 10D
        ' The voucher screen's Speichern opens its closing; it is paid in cash.
        k.Aufruf("OnAusgabeWertgutschein", OptionContext.AbschlussAnzeigen)
        ' EingabeText carries the amount tendered. The first payment choice is booked as Bargeld,
        ' as the final assertion shows.
        k.Client.SetValue("EingabeText", "20")
        k.Aufruf("ZahlungsmittelAuswaehlen", k.POS.ZahlungsmittelAuswahl.First())
        k.Aufruf("FunktionAusfuehren", k.POS.GetFunktionsButton(FunktionsType.BonAbschlussFertigstellen))
        Dim Gutschein = CType(k.Erwarte(EventDataType.AusgabeWertgutschein), BarbewegungDaten)
        Assert.Equal(2, Gutschein.Anzahl)
        Assert.Equal(20D, Gutschein.Betrag)
        Dim Daten = CType(k.Erwarte(EventDataType.BelegAbschliessen), BelegAbschlussDaten)
        Assert.Equal(POSClientBase.ArtAbschluss.WertgutscheinAbschluss, Daten.Art)
        Assert.Equal(20D, Daten.Beleg.Zahlungsdaten.First(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Bargeld).Betrag)
    End Sub

    <Fact>
    Public Sub Kundensuche_UndAuswahl()
        ' More than 100 customers in the data; the search finds one.
        Dim k As New Kassa("INSERT INTO Adressen (Name1) SELECT CONCAT('Kunde ', seq) FROM seq_1_to_120;")
        ' The insert above uses the MariaDB sequence table seq_1_to_120 to add 120 addresses, so
        ' the search runs over more than 100 customers. The name filter must still narrow the
        ' result to one existing entry.
        Dim Suche = CType(k.Aufruf("CreateKundeSuchenClient"), KundeSuchenClient)
        Suche.FilterKundenSuche.Name = "Hub"
        Suche.KundenSucheStarten().Wait()
        Dim Kunde = Assert.Single(Suche.Treffer)
        Assert.Equal("Wien", Kunde.Ort)
        k.Aufruf("KundeAuswaehlen", Kunde, False)
        ' The selected customer is the same object the search returned, not a copy.
        Assert.Same(Kunde, k.Client.GetValue("Kunde"))
        k.Aufruf("GetKundenNotizen")
        ' GetKundenNotizen writes the notes into that same customer object.
        Assert.Equal("Stammgast", Kunde.Notizen)
    End Sub

    <Fact>
    Public Sub Anmeldung_MitKellnerschluessel()
        Dim Ordner = IO.Path.Combine(IO.Path.GetTempPath(), "key-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Ordner)
        Dim Kasse = IO.Path.Combine(Ordner, "kasse"), Schluessel = IO.Path.Combine(Ordner, "schluessel")
        ' socat links two pseudo-terminals under the given paths, and bytes written to one end
        ' arrive at the other. "schluessel" plays the key reader and "kasse" the till's serial
        ' port. UseShellExecute False starts socat directly, and socat must be on the PATH.
        Using Paar = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("socat", $"pty,raw,echo=0,link={Kasse} pty,raw,echo=0,link={Schluessel}") With {.UseShellExecute = False})
            Try
                ' Waits until socat has created both links, for at most 5 seconds.
                Warte(Function() IO.File.Exists(Kasse) AndAlso IO.File.Exists(Schluessel))
                ' Maps port 7 to the pseudo-terminal before Kassa is built; the settings update
                ' passed to Kassa selects port 7.
                Environment.SetEnvironmentVariable("MIVETIA_COM7", Kasse)
                Dim k As New Kassa("UPDATE EinstellungenKassaPC SET KellnerschluesselPort = 7;")
                Dim Eva = k.POS.VerkaeuferCollection.First(Function(v) v.ID = 2)
                Assert.Equal("AB1234567890", Eva.KeyCode)
                ' Starts with seller 1 logged on, so the switch to the seller with ID 2 can be
                ' observed.
                k.Client.SetValue("Verkaeufer", k.POS.VerkaeuferCollection.First(Function(v) v.ID = 1))
                ' The report is "01", then the key code stored for the seller with ID 2, then a
                ' carriage return.
                IO.File.WriteAllText(Schluessel, "01AB1234567890" & vbCr)
                ' The key's report arrives through the dispatcher, so Warte pumps it until the
                ' seller changes.
                Warte(Function() k.Client.GetValue("Verkaeufer") Is Eva)
                Assert.Same(Eva, k.Client.GetValue("Verkaeufer"))
                Assert.True(CBool(k.Client.GetValue("KeyManagerAnmeldung")))
                Assert.NotNull(k.Erwarte(EventDataType.LogonDialogClosed))
            Finally
                ' Stops socat in every case, including a failed assertion, before the process
                ' object is disposed.
                Paar.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Kellnerschluessel_KurzeMeldungWirdUebergangen()
        Dim Ordner = IO.Path.Combine(IO.Path.GetTempPath(), "key-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Ordner)
        Dim Kasse = IO.Path.Combine(Ordner, "kasse"), Schluessel = IO.Path.Combine(Ordner, "schluessel")
        Using Paar = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("socat", $"pty,raw,echo=0,link={Kasse} pty,raw,echo=0,link={Schluessel}") With {.UseShellExecute = False})
            Try
                Warte(Function() IO.File.Exists(Kasse) AndAlso IO.File.Exists(Schluessel))
                Environment.SetEnvironmentVariable("MIVETIA_COM7", Kasse)
                Dim k As New Kassa("UPDATE EinstellungenKassaPC SET KellnerschluesselPort = 7;")
                Dim Eva = k.POS.VerkaeuferCollection.First(Function(v) v.ID = 2)
                k.Client.SetValue("Verkaeufer", k.POS.VerkaeuferCollection.First(Function(v) v.ID = 1))
                ' A message shorter than a key code, read on its own, then the key.
                IO.File.WriteAllText(Schluessel, "01AB" & vbCr)
                ' The pause lets the short message be read on its own before the full key arrives.
                ' The test shows that the short message is passed over and the full key still logs
                ' the seller on.
                Threading.Thread.Sleep(1000)
                IO.File.WriteAllText(Schluessel, "01AB1234567890" & vbCr)
                Warte(Function() k.Client.GetValue("Verkaeufer") Is Eva)
                Assert.Same(Eva, k.Client.GetValue("Verkaeufer"))
            Finally
                Paar.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Lets the till's dispatcher run (the key's reports come through it) until the condition holds.
    ''' </summary>
    Private Shared Sub Warte(Bedingung As Func(Of Boolean))
        Dim Ende = Date.Now.AddSeconds(5)
        ' The condition is checked before each round. After 5 seconds the loop gives up without
        ' failing, and the caller's assertion reports the outcome.
        Do Until Bedingung() OrElse Date.Now > Ende
            Dim Frame As New Windows.Threading.DispatcherFrame()
            ' Queues, at Background priority, an action that ends the frame. PushFrame therefore
            ' runs all higher-priority work already queued, then returns.
            Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New Action(Sub() Frame.Continue = False))
            Windows.Threading.Dispatcher.PushFrame(Frame)
            ' The pause gives the serial reads time between rounds.
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub BelegListe_Wiederholen()
        Dim k As New Kassa("INSERT INTO Formulare (ID, AdressenID, BelegkreisID, Brutto, Jahr, Nummer, Datum) VALUES (7, 10, 1, 12.5, @jahr, 42, @heute);")
        Dim Liste = CType(k.Aufruf("CreatePOSBelegInfoClient", False), POSBelegInfoClient)
        Dim Beleg = Assert.Single(Liste.Belege)
        Assert.Equal(12.5D, Beleg.GesamtSumme)
        k.Aufruf("BelegWiederholen", Beleg)
        ' The host is asked to repeat the receipt by its ID, 7.
        Assert.Equal(7L, k.Erwarte(EventDataType.BelegWiederholen))
        Assert.True(CBool(k.Client.GetValue("Bon_Wiederholung")))
    End Sub

    <Fact>
    Public Sub BelegListe_TagGewechseltVorDemLaden_NurDerNeueTag()
        ' Receipt 8 is dated one day earlier. It appears only if the list shows yesterday.
        Dim k As New Kassa("INSERT INTO Formulare (ID, AdressenID, BelegkreisID, Brutto, Jahr, Nummer, Datum) VALUES (7, 10, 1, 12.5, @jahr, 42, @heute), (8, 10, 1, 3.2, @jahr, 41, @heute - 1);")
        Dim Liste = CType(k.Aufruf("CreatePOSBelegInfoClient", False), POSBelegInfoClient)
        ' Yesterday chosen and, before its list came, today again: only today's receipt is listed.
        Liste.Datum = Liste.Datum.AddDays(-1)
        ' Switching back before yesterday's load finishes must discard that stale result.
        Liste.Datum = Liste.Datum.AddDays(1)
        Dim Ende = Date.Now.AddSeconds(1)
        ' Waits at least one second and until the list is idle, so a late stale result would
        ' already have arrived.
        Warte(Function() Date.Now > Ende AndAlso Not Liste.IsBusy)
        Assert.Equal(7L, Assert.Single(Liste.Belege).BelegID)
    End Sub

    <Fact>
    Public Sub KassaSperre_MitKennwortAufheben()
        Dim k As New Kassa()
        k.Aufruf("KassaSperren")
        Assert.Equal(2L, k.Erwarte(EventDataType.KassaSperren))
        ' A wrong password leaves the till locked. The stored password then unlocks it.
        Assert.False(CBool(k.Aufruf("KassaSperreAufheben", "falsch", False)))
        Assert.True(CBool(k.Aufruf("KassaSperreAufheben", "geheim", False)))
    End Sub

    <Fact>
    Public Sub Admin_NeuerNavigationsButton()
        Dim k As New Kassa()
        ' Admin mode is switched on before the definition clients are created.
        k.Client.SetValue("AdminModus", True)
        Dim Definition = CType(k.Aufruf("CreateNavigationsButtonDefinitionClient", False), NavigationsButtonDefinitionClient)
        Definition.NavigationsButton.Type = NavigationsButtonType.Favorit
        Definition.NavigationsButton.Text = "Frühstück"
        Definition.Speichern().Wait()
        ' Saving assigns a non-zero ID and adds the button to the live collection.
        Assert.NotEqual(0L, Definition.NavigationsButton.ID)
        Assert.Contains(Definition.NavigationsButton, k.POS.NavigationsButtons)
        ' Reads the buttons back from the database, so the stored text is checked apart from the
        ' in-memory object.
        Dim Neu = DataAccess32.GetNavigationsButtons(New WarengruppenCollection()).Single(Function(b) b.ID = Definition.NavigationsButton.ID)
        Assert.Equal("Frühstück", Neu.Text)
    End Sub

    <Fact>
    Public Sub Admin_ProduktButton_NachLoeschenImNetzwerkWiederGespeichert()
        Dim k As New Kassa()
        k.Client.SetValue("AdminModus", True)
        Dim Button = k.POS.ProduktButtonViewer.ProduktButtons.First(Function(b) b.Nummer = "300")
        Dim Definition = CType(k.Aufruf("CreateProduktButtonDefinitionClient", Button), ProduktButtonDefinitionClient)
        ' The first save stores the button and gives it its ID.
        Definition.Speichern().Wait()
        ' Another till deletes the stored key; saving it here stores it anew.
        Kassa.Ausfuehren(Kassa.Datenbank, "DELETE FROM POSProduktButtons")
        ' Saving again after the row was deleted elsewhere stores the button anew, so its ID is
        ' still non-zero.
        Definition.Speichern().Wait()
        Assert.NotEqual(0L, Button.ID)
    End Sub

    <Fact>
    Public Sub Kartenzahlung_UeberDenHost()
        Dim k As New Kassa("UPDATE DiverseEinstellungen SET POSKartenzahlungen = 1;")
        k.Eingabe(FunktionsType.ProduktEingeben, "300")
        k.Aufruf("AbschlussAnzeigen", POSClientBase.ArtAbschluss.StandardAbschluss)
        ' The terminal button is found by matching its header to the description of the
        ' PaymentTerminal payment type.
        Dim Terminal = k.POS.ZahlungsmittelAuswahl.First(Function(b) b.HeaderText = New Zahlungsmittel(ZahlungsmittelType.PaymentTerminal).Bezeichnung)
        k.Aufruf("ZahlungsmittelAuswaehlen", Terminal)
        k.Aufruf("FunktionAusfuehren", k.POS.GetFunktionsButton(FunktionsType.BonAbschlussFertigstellen))
        ' The host is asked to start a card payment of 4.50, the price of product 300.
        Assert.Equal(4.5D, CDec(k.Erwarte(EventDataType.ButtonBankomatZahlungStarten)))
        Threading.Thread.Sleep(500)
        ' Without the host's result the receipt stays open, so no closing event has been raised
        ' yet.
        Assert.Null(k.Erwarte(EventDataType.BelegAbschliessen, 0))
        ' The host reports the terminal's approval: the card payment is booked and the receipt closed.
        k.Aufruf("BankomatZahlungErgebnis", 4.5D, False)
        Dim Daten = CType(k.Erwarte(EventDataType.BelegAbschliessen), BelegAbschlussDaten)
        Assert.Equal(4.5D, Daten.Beleg.Zahlungsdaten.First(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.PaymentTerminal).Betrag)
        ' The approved card amount covers the whole total, so nothing remains open.
        Assert.Equal(0D, Daten.Beleg.OffenerBetrag)
    End Sub

    <Fact>
    Public Sub Fremdpreisliste_SucheInWarengruppe()
        Dim k As New Kassa("UPDATE DiverseEinstellungen SET Fremdpreislisten = 1, Standardkonto = 1; INSERT INTO BezeichnungErlösekonten (ID, MWSt) VALUES (1, 20);
            INSERT INTO ÜbersichtFremdPreislisten (Bezeichnung, Gruppe) VALUES ('X', 'FP'); CREATE TABLE Preisliste_X (ID INT, Warengruppe VARCHAR(9), Artikelnummer VARCHAR(9), Text VARCHAR(9), VKPreis INT);
            INSERT INTO Preisliste_X VALUES (1, 'A_1', '71', 'Schraube', 1), (2, 'B', '72', 'Mutter', 1);")
        ' Price list prefix, group, then the text: only the group's article is found.
        Dim Suche = Function(Text As String) DataAccess32.GetProduktButtons(Text, k.POS.ProduktFotoCollection, New WarengruppenCollection(), k.POS.EinstellungenKassa, DataAccess32.GetFremdPreisListenInfoData(Nothing), Nothing).ProduktButtons.Single().Nummer
        ' The search text is the price list prefix "FP", then the group, then the article text.
        ' "FPB7" finds only article 72 in group B. "FPA_17" takes "A_1" as the group, underscore
        ' included, and finds only article 71.
        Assert.Equal("72", Suche("FPB7"))
        ' A group name holding an underscore is matched as it stands.
        Assert.Equal("71", Suche("FPA_17"))
    End Sub

End Class

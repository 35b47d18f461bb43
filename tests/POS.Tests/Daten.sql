-- A small till: branch 1, till 1 (Belegkreis 1), two sellers, three products, two customers, float 100.
INSERT INTO Filiallager (ID, Bezeichnung) VALUES (1, 'Zentrale');
INSERT INTO Belegkreise (ID, FiliallagerID, KennzeichenBelegkreis, FormularArt, KassaNummer) VALUES (1, 1, 'K1', 1, 1);
INSERT INTO EinstellungenKassa (BelegkreisID, AnzahlKommaMenge, AnzahlKommaPreis) VALUES (1, 2, 2);
INSERT INTO EinstellungenKassaPC (FiliallagerID, FlagSettings, BelegkreisID) VALUES (1, 3, 1);
INSERT INTO DiverseEinstellungen (POSTischabrechnung, Kassabuch, POSDeviceSettings) VALUES (1, 1, 3);
INSERT INTO EinstellungenAußendienst (Verwenden) VALUES (0);
INSERT INTO EinstellungenShop (ShopVerwenden) VALUES (0);
INSERT INTO Adressen (ID, Name1, Kunde) VALUES (-1, 'Standard', 0);
INSERT INTO Adressen (ID, Name1, Vorname, PLZ, Ort, Notizen) VALUES (10, 'Huber', 'Anna', '1010', 'Wien', 'Stammgast');
INSERT INTO Adressen (ID, Name1, Vorname, PLZ, Ort, Liefersperre) VALUES (11, 'Maier', 'Karl', '8010', 'Graz', 1);
INSERT INTO BezeichnungArtikelgruppen (ID, Nummer, Bezeichnung) VALUES (1, '1', 'Getränke');
INSERT INTO Artikelstamm (ID, ArtikelgruppenID, Nummer, Kurztext, Bezeichnung, StandardVK) VALUES
  (1, 1, '100', 'Kaffee', 'Kaffee', 3.20), (2, 1, '200', 'Tee', 'Tee', 2.80), (3, 1, '300', 'Kuchen', 'Kuchen', 4.50);
INSERT INTO Benutzernamen (ID, Benutzername, Kennwort) VALUES (1, 'Admin', ''), (2, 'Eva', '2A2C3E203D24');
INSERT INTO VerkäuferKassa (KassaID, FiliallagerID, BenutzerID) VALUES (1, 1, 1), (1, 1, 2);
INSERT INTO DiverseDaten (Kennzeichen, WertLong, WertMemo) VALUES (82, 2, 'AB1234567890');
INSERT INTO POSBereichTische (ID, Bezeichnung, Anzahl, AbNummer) VALUES (1, 'Terrasse', 4, 1);
INSERT INTO BewegungenKassa (BelegkreisID, Datum, Kennzeichen, Betrag, Text) VALUES (1, @heute, 3, 100, 'Wechselgeld');
INSERT INTO POSNavButtons (ID, ArtikelgruppenID, Favorit, Text, OrderNumber) VALUES (1, 1, 0, '', 0);

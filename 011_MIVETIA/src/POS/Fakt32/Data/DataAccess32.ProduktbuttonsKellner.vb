' Loads the till's touch buttons, revenue accounts, waiters and regular customers from the
' database and turns the rows into POS.Touch objects. Product buttons come from one shared SELECT
' built by GetSQLStringBuilderProduktButton, whose columns depend on the price settings. GetPreis
' must read exactly those columns, and GetProduktfoto fills the shared Produktfotos collection as
' rows become buttons. Favourite areas combine article buttons with group buttons taken from
' WarengruppenAuswahl and sort them by PositionIndex. Waiters are gathered from the till's
' assignments, matched against the separate user database, and then given notepad settings and
' optional key codes.
Imports MIVETIA.POS.Touch

Namespace POS.Fakt32.Data
    Partial Public NotInheritable Class DataAccess32
#Region "Produktbuttons"

        ''' <summary>
        ''' Builds the buttons of one favourite area in two passes: article buttons from the shared
        ''' product query joined to POSProduktButtons, then group buttons whose rows have ArtikelID
        ''' = 0. Both kinds end up in one list ordered by PositionIndex.
        ''' </summary>
        Public Shared Function GetProduktButtons(FavoritenBereich As INavigationsButton, Produktfotos As IObjectCollection(Of IProduktFoto), WarengruppenFakt As WarengruppenCollection, Einstellungen As IEinstellungenKassa, WarengruppenAuswahl As IWarengruppenAuswahl) As IEnumerable(Of IProduktButton)
            ' AndAlso means the connection check runs only in tablet portrait mode; if it fails
            ' there, an empty list is returned and no query is sent.
            If Einstellungen.TabletModusHochformat AndAlso CheckDBConnection() = False Then
                Return New List(Of IProduktButton)
            End If

            Using DB = DatabaseConnection32.CreateDataAccess
                Dim Result = New List(Of IProduktButton)
                Dim SQL_SB As SQLStringBuilder
                Dim Dt As DataTable

                'Einzelartikel
                SQL_SB = GetSQLStringBuilderProduktButton(Einstellungen, "P.PositionIndex, P.Text, P.ID AS ButtonID", New Dictionary(Of String, String) From {
                                                          {"POSProduktButtons AS P INNER JOIN", "ON A.ID = P.ArtikelID"}},
                                                          $"P.FavoritenID = {FavoritenBereich.ID}", False)

                Dt = DB.GetData(SQL_SB.ToString)
                ' Passing True makes CreateProduktButtons also read PositionIndex, Text and
                ' ButtonID, which exist in this table only because they were added to the SELECT
                ' above.
                Result.AddRange(CreateProduktButtons(Dt, Produktfotos, WarengruppenFakt, Einstellungen, True))

                ' The builder is reused for a plain query that bypasses
                ' GetSQLStringBuilderProduktButton, so the article status, textile and branch
                ' filters do not apply to group buttons.
                SQL_SB.Clear()
                SQL_SB.AppendLine("SELECT PB.ArtikelgruppenID, PB.UntergruppenID, PB.PositionIndex, PB.Text, PB.ID AS ButtonID ")
                SQL_SB.AppendLine("FROM POSProduktButtons AS PB ")
                SQL_SB.AppendLine($"WHERE PB.FavoritenID = {FavoritenBereich.ID} AND PB.ArtikelID = 0")
                Dt = DB.GetData(SQL_SB.ToString)
                If Dt.Rows.Count > 0 Then
                    For Each Row As DataRow In Dt.Rows
                        ' Each group row is mapped to its Warengruppe record ID and then to the
                        ' matching button in WarengruppenAuswahl; rows whose group has no button
                        ' there are skipped without notice.
                        Dim Wg = WarengruppenFakt.GetWarengruppe(CLng(Row("ArtikelgruppenID")), CLng(Row("UntergruppenID")))
                        Dim WgID = WarengruppenFakt.GetDatensatzID(Wg)
                        Dim WgButton = WarengruppenAuswahl.GetItem(WgID)
                        If Not WgButton Is Nothing Then
                            ' The converted group button is given the favourite's own position and
                            ' button ID, so it sorts alongside the article buttons.
                            Dim PButton = WgButton.ToProduktButton
                            PButton.PositionIndex = CInt(Row("PositionIndex"))
                            PButton.ID = CLng(Row("ButtonID"))
                            Dim ButtonText As String = Nothing
                            ' A DBNull or empty Text leaves TextOptional as the conversion set it.
                            If Not IsDBNull(Row("Text")) Then
                                ButtonText = CStr(Row("Text"))
                            End If
                            If Not String.IsNullOrEmpty(ButtonText) Then
                                PButton.TextOptional = ButtonText
                            End If

                            Result.Add(PButton)
                        End If
                    Next
                End If

                ' OrderBy is stable, so buttons with equal PositionIndex keep their insertion
                ' order, with article buttons ahead of group buttons.
                Return Result.OrderBy(Function(b) b.PositionIndex)
            End Using
        End Function


        ''' <summary>
        ''' Lists the article buttons of one article group and subgroup, sorted by article number,
        ''' using the same price and photo logic as the favourites but without the favourite
        ''' columns.
        ''' </summary>
        Public Shared Function GetProduktButtons(ArtikelgruppenID As Long, UntergruppenID As Long, Produktfotos As IObjectCollection(Of IProduktFoto), Warengruppen As WarengruppenCollection, Einstellungen As IEinstellungenKassa) As IEnumerable(Of ProduktButton)
            If Einstellungen.TabletModusHochformat AndAlso CheckDBConnection() = False Then
                Return New List(Of ProduktButton)
            End If

            Using DB = DatabaseConnection32.CreateDataAccess
                Dim SQL_SB = GetSQLStringBuilderProduktButton(Einstellungen, False)
                ' The group filter is added on top of the base filters that
                ' GetSQLStringBuilderProduktButton already appended.
                SQL_SB.AppendSearchCondition($"A.ArtikelgruppenID = {ArtikelgruppenID} AND A.UntergruppenID = {UntergruppenID}")
                SQL_SB.AppendLine(" ORDER BY A.Nummer")
                Dim Dt = DB.GetData(SQL_SB.ToString)
                Return CreateProduktButtons(Dt, Produktfotos, Warengruppen, Einstellungen)
            End Using
        End Function

        ''' <summary>
        ''' Builds buttons for a separate price list. Each row must carry Artikelnummer, Text,
        ''' VKPreis and ID. No group ID or photo is attached, and FremdPreisListenID is stored on
        ''' every button.
        ''' </summary>
        Private Shared Function CreateProduktButtons(Table As DataTable, FremdPreisListenID As Long, Einstellungen As IEinstellungenKassa) As IEnumerable(Of ProduktButton)
            Dim Result = New List(Of ProduktButton)

            For Each Row As DataRow In Table.Rows
                Dim Nummer As String = CStr(Row("Artikelnummer"))
                Dim Text As String = CStr(Row("Text"))
                Dim Preis As Decimal = GetPreisFremdpreisliste(Row, Einstellungen)

                Dim Button = ProduktButton.CreateProduktButton(Nummer, Text, Preis, CInt(Row("ID")), 0, Nothing, FremdPreisListenID)
                Result.Add(Button)
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Treats VKPreis as a net price and adds the tax rate of the default account suggestion.
        ''' Example: VKPreis 10 and Steuersatz 20 give 10 * 120 / 100 = 12, which is then passed
        ''' through Rounded(2).
        ''' </summary>
        Private Shared Function GetPreisFremdpreisliste(Row As DataRow, Einstellungen As IEinstellungenKassa) As Decimal
            Dim Result = CDec(Row("VKPreis"))
            Dim Steuersatz = Einstellungen.KontoVorschlag.Steuersatz
            Result = Result * ((100 + Steuersatz) / 100)
            Return Result.Rounded(2)
        End Function

        Private Shared Function CreateProduktButtons(Table As DataTable, Produktfotos As IObjectCollection(Of IProduktFoto), Warengruppen As WarengruppenCollection, Einstellungen As IEinstellungenKassa) As IEnumerable(Of ProduktButton)
            ' Default path for rows outside a favourite area; the favourite-only columns are not
            ' read.
            Return CreateProduktButtons(Table, Produktfotos, Warengruppen, Einstellungen, False)
        End Function
        ''' <summary>
        ''' Turns each row of the shared product query into a button, resolving the group record ID,
        ''' the price via GetPreis and an optional photo. With Favoriten True the row must also
        ''' contain PositionIndex, ButtonID and Text, otherwise the DataRow column lookup throws.
        ''' </summary>
        Public Shared Function CreateProduktButtons(Table As DataTable, Produktfotos As IObjectCollection(Of IProduktFoto), Warengruppen As WarengruppenCollection, Einstellungen As IEinstellungenKassa, Favoriten As Boolean) As IEnumerable(Of ProduktButton)
            Dim Result = New List(Of ProduktButton)

            For Each Row As DataRow In Table.Rows
                Dim Wg = Warengruppen.GetWarengruppe(CLng(Row("ArtikelgruppenID")), CLng(Row("UntergruppenID")))
                Dim WgID = Warengruppen.GetDatensatzID(Wg)
                Dim Preis = GetPreis(Row, Einstellungen)

                Dim Button = ProduktButton.CreateProduktButton(CStr(Row("Nummer")), CStr(Row("Kurztext")), Preis, CInt(Row("ID")), WgID, GetProduktfoto(Einstellungen, Row, Produktfotos), Nothing)
                If Favoriten = True Then
                    Button.PositionIndex = CInt(Row("PositionIndex"))
                    Button.ID = CLng(Row("ButtonID"))
                    Dim ButtonText As String = Nothing
                    If Not IsDBNull(Row("Text")) Then
                        ButtonText = CStr(Row("Text"))
                    End If
                    If Not String.IsNullOrEmpty(ButtonText) Then
                        Button.TextOptional = ButtonText
                    End If
                End If
                Result.Add(Button)
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Computes the displayed price in stages: base price, percentage change, tax, optional
        ''' coarser rounding, and finally a StandardVK fallback. The base columns it reads must
        ''' match those GetSQLStringBuilderProduktButton selects for the same settings.
        ''' </summary>
        Private Shared Function GetPreis(Row As DataRow, Einstellungen As IEinstellungenKassa) As Decimal
            Dim Result = 0D
            Dim Einstellungen_PreisEinstellungen = Einstellungen.EinstellungenPreise

            ' Without a VK price list the base is StandardVK plus StandardVKArbeit, for example
            ' 8.50 + 1.50 = 10.
            If Einstellungen_PreisEinstellungen.VKPreislisteID = 0 Then
                Result = CDec(Row("StandardVK"))
                Result = Result + CDec(Row("StandardVKArbeit"))
            Else
                Select Case Einstellungen_PreisEinstellungen.Basisspalte
                    Case PreisBasisSpalte.Einkaufspreis
                        Result = CDec(Row("LetzterEK"))
                    Case PreisBasisSpalte.Bewetrungspreis
                        Result = CDec(Row("DurchschnittEK"))
                    Case PreisBasisSpalte.StandardVerkaufspreis
                        Result = CDec(Row("StandardVK"))
                    ' With no base column the Preis from the price-list subquery is used. A
                    ' missing entry arrives as DBNull and leaves 0, which is replaced by
                    ' StandardVK only when StandardpreisVerwenden is set.
                    Case PreisBasisSpalte.None
                        If Not IsDBNull(Row("Preis")) Then
                            Result = CDec(Row("Preis"))
                        End If

                        If Result = 0 And Einstellungen_PreisEinstellungen.StandardpreisVerwenden = True Then
                            Result = CDec(Row("StandardVK"))
                        End If
                End Select
            End If


            ' Without a group setting, one percentage applies to every article: 10 with
            ' ProzentVeraenderung 10 becomes 10 + 10 * 10 / 100 = 11.
            If Einstellungen_PreisEinstellungen.ProzentGruppe = Prozentgruppe.None Then
                If Not Einstellungen_PreisEinstellungen.ProzentVeraenderung = 0 Then
                    Result = Result + (Result * Einstellungen_PreisEinstellungen.ProzentVeraenderung) / 100
                End If
            Else
                ' The percentage is looked up per article group or per price group. An ID of 0, or
                ' a group with no entry (FirstOrDefault gives 0), leaves the price unchanged.
                Dim GruppenID As Long
                If Einstellungen_PreisEinstellungen.ProzentGruppe = Prozentgruppe.ArtikelGruppe Then
                    GruppenID = CLng(Row("ArtikelgruppenID"))
                ElseIf Einstellungen_PreisEinstellungen.ProzentGruppe = Prozentgruppe.PreisGruppe Then
                    GruppenID = CLng(Row("PreisgruppenID"))
                End If

                If Not GruppenID = 0 Then
                    Dim Prozent = Einstellungen_PreisEinstellungen.ProzentVeraenderungGruppen.Where(Function(b) b.Key = GruppenID).Select(Function(b) b.Value).FirstOrDefault()
                    If Not Prozent = 0 Then
                        Result = Result + (Result * Prozent / 100)
                    End If
                End If

            End If

            Result = Result.Rounded(Einstellungen.AnzahlKommaPreis)

            ' Net prices get the article's own MWSt added, so 11 at MWSt 20 becomes 13.20. A zero
            ' price is skipped here so that the fallback below still applies.
            If Not Result = 0 AndAlso Einstellungen_PreisEinstellungen.BruttoJaNein = False Then
                Result = (Result * ((100 + CDec(Row("MWSt"))) / 100)).Rounded(Einstellungen.AnzahlKommaPreis)
            End If

            ' This evaluates as (RundenPreis = None) = False, so it runs for any rounding step
            ' other than None. Cent_10 passes 1 to Rounded and Ganze_Euro passes 0.
            If Einstellungen_PreisEinstellungen.RundenPreis = RundenWert.None = False Then
                Dim AnzahlKomma = GetAnzahlKommaRundung(Einstellungen_PreisEinstellungen.RundenPreis)
                Result = Result.Rounded(AnzahlKomma)
            End If

            ' A price that is still 0 after all steps is replaced by the raw StandardVK, with no
            ' percentage, tax or rounding applied.
            If Result = 0 Then
                Result = CDec(Row("StandardVK"))
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Every RundenWert other than Ganze_Euro and Cent_10, including None, maps to 2.
        ''' </summary>
        Private Shared Function GetAnzahlKommaRundung(Rundung As RundenWert) As Integer
            Select Case Rundung
                Case RundenWert.Ganze_Euro
                    Return 0
                Case RundenWert.Cent_10
                    Return 1
                Case Else
                    Return 2
            End Select
        End Function

        Private Shared Function GetSQLStringBuilderProduktButton(Einstellungen As IEinstellungenKassa, Produktsuche As Boolean) As SQLStringBuilder

            Return GetSQLStringBuilderProduktButton(Einstellungen, Nothing, Nothing, Nothing, Produktsuche)
        End Function

        ''' <summary>
        ''' Builds the shared product SELECT. Callers may add extra columns, one join and one
        ''' condition. Only the join dictionary's first entry is used: its key goes before the
        ''' parenthesised Artikelstamm join and its value after it.
        ''' </summary>
        Private Shared Function GetSQLStringBuilderProduktButton(Einstellungen As IEinstellungenKassa, Append_SELECT As String, Append_JOIN As Dictionary(Of String, String), Append_SearchCondition As String, Produktsuche As Boolean) As SQLStringBuilder
            Dim SQL_SB = New SQLStringBuilder
            SQL_SB.Append("SELECT ")
            If Produktsuche = True Then
                SQL_SB.Append($"TOP {1001} ") ' Maxsuchergebnis max. 1001 -> kein Test, ob zu grosses Suchergebnis mehr nötig, die liste ist so schon zu gross
            End If
            SQL_SB.Append("A.ID, A.ArtikelgruppenID, A.UntergruppenID, A.PreisgruppenID, A.Nummer, A.Kurztext, A.StandardVK, A.StandardVKArbeit, A.MWSt, AE.Foto_Mittel, AE.Foto_Gross")

            If Not String.IsNullOrEmpty(Append_SELECT) Then
                SQL_SB.Append($", {Append_SELECT}")
            End If

            ' The price columns follow the price settings. A correlated subquery supplies Preis
            ' from the selected price list when there is no base column; otherwise LetzterEK and
            ' DurchschnittEK are added. Without a price list neither is selected, which matches
            ' the StandardVK path in GetPreis.
            If Einstellungen.EinstellungenPreise.VKPreislisteID > 0 Then
                If Einstellungen.EinstellungenPreise.Basisspalte = PreisBasisSpalte.None Then
                    SQL_SB.Append($", (SELECT P.Preis FROM Preise AS P WHERE P.ArtikelID = A.ID AND P.BezeichnungPreislistenID = {Einstellungen.EinstellungenPreise.VKPreislisteID}) AS Preis")
                Else
                    SQL_SB.Append(", A.LetzterEK, A.DurchschnittEK")
                End If
            End If

            SQL_SB.AppendLinefeed()
            SQL_SB.Append("FROM ")

            ' With the favourites join this yields FROM POSProduktButtons AS P INNER JOIN
            ' ((Artikelstamm AS A LEFT JOIN Artikelstamm_Erweitert AS AE ON AE.ArtikelID = A.ID))
            ' ON A.ID = P.ArtikelID.
            If Not Append_JOIN Is Nothing Then
                SQL_SB.Append($"{Append_JOIN.First.Key} (")
            End If
            ' The LEFT JOIN keeps articles without an Artikelstamm_Erweitert row. Their Foto
            ' columns come back as DBNull, and GetProduktfoto checks for that.
            SQL_SB.Append("(Artikelstamm AS A LEFT JOIN Artikelstamm_Erweitert AS AE ON AE.ArtikelID = A.ID)")
            If Not Append_JOIN Is Nothing Then
                SQL_SB.Append($") {Append_JOIN.First.Value}")
            End If
            SQL_SB.AppendLinefeed()


            If Not String.IsNullOrEmpty(Append_SearchCondition) Then
                SQL_SB.AppendSearchCondition(Append_SearchCondition)
            End If

            ' Base filters for every product query: StatusArtikel below 2, KennzeichenTextil not
            ' 1, and FiliallagerID either 0 or the till's configured FiliallagerID.
            SQL_SB.AppendSearchCondition("A.StatusArtikel < 2")
            SQL_SB.AppendSearchCondition("A.KennzeichenTextil <> 1")
            SQL_SB.AppendSearchCondition($"(A.FiliallagerID = 0 OR A.FiliallagerID = {Einstellungen.FiliallagerID})")


            Return SQL_SB
        End Function

        ''' <summary>
        ''' Returns Nothing when photos are switched off or no file name is stored. Foto_Mittel is
        ''' preferred over Foto_Gross.
        ''' </summary>
        Private Shared Function GetProduktfoto(Einstellungen As IEinstellungenKassa, Row As DataRow, Produktfotos As IObjectCollection(Of IProduktFoto)) As IProduktFoto
            If Einstellungen.FotosVerwenden = False Then
                Return Nothing
            End If

            Dim FotoName_Dt = String.Empty

            If Not IsDBNull(Row("Foto_Mittel")) Then
                FotoName_Dt = CStr(Row("Foto_Mittel"))
            End If

            If String.IsNullOrEmpty(FotoName_Dt) AndAlso Not IsDBNull(Row("Foto_Gross")) Then
                FotoName_Dt = CStr(Row("Foto_Gross"))
            End If

            Dim Result As IProduktFoto = Nothing
            If Not String.IsNullOrEmpty(FotoName_Dt) Then
                Dim PfadName = IO.Path.Combine(Settings32.PictureDirectory, FotoName_Dt)
                ' The shared Produktfotos collection acts as a cache keyed on the full path. A new
                ' ProduktFoto is created and added only when the file exists, so later rows and
                ' calls reuse it. A missing file yields Nothing.
                Result = Produktfotos.Where(Function(a) a.Dateipfad_Original = IO.Path.Combine(Settings32.PictureDirectory, FotoName_Dt)).FirstOrDefault
                If Result Is Nothing AndAlso IO.File.Exists(PfadName) Then
                    Result = New ProduktFoto(PfadName, FotoName_Dt)
                    Produktfotos.Add(Result)
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Reads the sort setting for one article list from DiverseDaten (Kennzeichen 17), and only
        ''' the first matching row counts. A missing row or WertInteger 0 gives "Bezeichnung"; any
        ''' other value gives "Nummer".
        ''' </summary>
        Private Shared Function GetSortierungArtikelgruppen(DB As DatabaseConnection32, ArtListe As Integer) As String
            Dim nSort As Integer = 0
            Dim Dt As DataTable = DB.GetData($"SELECT * FROM DiverseDaten WHERE Kennzeichen = 17 AND Kennzeichen2 = {ArtListe} ")
            If Dt.Rows.Count > 0 Then nSort = CInt(Dt.Rows(0)("WertInteger"))
            Return CStr(IIf(nSort = 0, "Bezeichnung", "Nummer"))
        End Function
#End Region

#Region "KontoAuswahl"
        ''' <summary>
        ''' Returns the revenue accounts with ArtKonto below 100 in ID order, dropping those whose
        ''' GültigBis lies before Datum.
        ''' </summary>
        Public Shared Function GetKontoAuswahlItems(Datum As Date) As IEnumerable(Of IKontoAuswahlItem)
            Using DB = DatabaseConnection32.CreateDataAccess
                Dim Dt = DB.GetData("SELECT * FROM BezeichnungErlösekonten WHERE ArtKonto < 100 ORDER BY ID")
                Dim DtDatum As Double
                Dim Result = New List(Of IKontoAuswahlItem)

                For Each Row As DataRow In Dt.Rows
                    ' GültigBis is stored as an OLE Automation date number, and 0 means no end
                    ' date. Full Date values are compared, so a limit earlier on the same day than
                    ' Datum also excludes the account.
                    DtDatum = CDbl(Row("GültigBis"))

                    Dim DatumOk = True
                    If Not DtDatum = 0 AndAlso Date.FromOADate(DtDatum) < Datum Then
                        DatumOk = False
                    End If

                    If DatumOk = True Then
                        Result.Add(New KontoAuswahlItem(CLng(Row("ID")), CStr(Row("Bezeichnung")), CDec(Row("MWSt")), CInt(Row("ID"))))
                    End If
                Next

                Return Result
            End Using
        End Function
#End Region

#Region "Kellner (Verkäufer)"
        ''' <summary>
        ''' Collects the allowed user IDs first, then builds Verkaeufer objects from the separate
        ''' user database. The result is therefore ordered by Benutzername, and allowed IDs without
        ''' a user row are dropped.
        ''' </summary>
        Public Shared Function GetVerkaeufer(KassaID As Long, Einstellungen As IEinstellungenKassa) As IEnumerable(Of IVerkaeufer)
            Dim Result = New List(Of IVerkaeufer)
            Dim BenutzerIDs = New List(Of Long)

            'Verkäufer aus Fakt
            Using DB = DatabaseConnection32.CreateDataAccess
                ' In offline mode only the configured AußendienstMitarbeiterID is allowed; the
                ' VerkäuferKassa assignments for this KassaID and FiliallagerID are not read.
                If Einstellungen.ADMOfflineModus = True Then
                    BenutzerIDs.Add(CLng(Einstellungen.AußendienstMitarbeiterID))
                Else
                    Dim Dt = DB.GetData($"SELECT * FROM VerkäuferKassa WHERE KassaID = {KassaID} AND FiliallagerID = {Einstellungen.FiliallagerID}")
                    For Each Row As DataRow In Dt.Rows
                        BenutzerIDs.Add(CLng(Row("BenutzerID")))
                    Next
                End If

                Using DBB = DatabaseConnection32.CreateDataAccessBenutzer
                    Dim DtB = DBB.GetData("SELECT * FROM Benutzernamen ORDER BY Benutzername")
                    For Each Row As DataRow In DtB.Rows
                        Dim ID = CLng(Row("ID"))
                        If BenutzerIDs.Contains(ID) = True Then
                            ' The stored Kennwort goes through FaktKennwortEncoder.Entschluesseln
                            ' before it is handed to the Verkaeufer.
                            Result.Add(New Verkaeufer(ID, CStr(Row("Benutzername")), FaktKennwortEncoder.Entschluesseln("MIVETIA-Fakt", CStr(Row("Kennwort")))))
                        End If
                    Next
                End Using

                'Benuterzdaten
                Dim DtBD = DB.GetData($"SELECT * FROM Benutzerdaten WHERE ProgrammteilID = 31")
                For Each Row As DataRow In DtBD.Rows
                    ' Benutzerdaten rows for ProgrammteilID 31 are matched to waiters by ID, with
                    ' both sides compared as Integer. Einstellung 1 turns the notepad on and any
                    ' other value turns it off. Rows for users not in the result are ignored.
                    Dim BD = (From b As IVerkaeufer In Result Where CInt(b.ID) = CInt(Row("BenutzerID"))).FirstOrDefault
                    If Not BD Is Nothing Then
                        'Einstellungen BenutzerDaten
                        'Notizzettel
                        BD.Einstellungen.NotizblockEinblenden = CInt(Row("Einstellung")) = 1
                    End If
                Next

                ' Key codes are loaded only when key use is enabled; otherwise KeyCode stays as
                ' the Verkaeufer constructor left it.
                If Einstellungen.KellnerSchluesselVerwenden = True Then
                    SetKellnerSchluesselZuordnungen(Result)
                End If
            End Using

            Return Result
        End Function

        ''' <summary>
        ''' Assigns key codes from DiverseDaten rows with Kennzeichen 82, where WertLong holds the
        ''' user ID and WertMemo the code. If several rows name the same user, the last one read
        ''' wins. Waiters without a row are left unchanged.
        ''' </summary>
        Public Shared Sub SetKellnerSchluesselZuordnungen(Verkaeufer As IEnumerable(Of IVerkaeufer))
            Using DBV = DatabaseConnection32.CreateDataAccess
                Dim DtDD = DBV.GetData("SELECT * FROM DiverseDaten WHERE Kennzeichen = 82")
                For Each Row As DataRow In DtDD.Rows
                    Dim V = Verkaeufer.Where(Function(b) b.ID = CLng(Row("WertLong"))).FirstOrDefault
                    If Not V Is Nothing Then
                        V.KeyCode = CStr(Row("WertMemo"))
                    End If
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Loads the user with ID 1; if no such row exists, Rows(0) throws instead of returning
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetAdmin() As IVerkaeufer
            Dim V As IVerkaeufer
            Using DBB = DatabaseConnection32.CreateDataAccessBenutzer
                Dim Dt = DBB.GetData($"SELECT * FROM Benutzernamen WHERE ID = 1")
                Dim Row = Dt.Rows(0)
                V = New Verkaeufer(CLng(Row("ID")), CStr(Row("Benutzername")), FaktKennwortEncoder.Entschluesseln("MIVETIA-Fakt", CStr(Row("Kennwort"))))
            End Using
            Return V
        End Function

#End Region


#Region "Stammkunde"
        ''' <summary>
        ''' Looks up a customer by regular-customer code, searching only addresses flagged as
        ''' customers and not deleted.
        ''' </summary>
        Public Shared Function GetStammKunde(StammkundenCode As String) As IKundeSuchergebnis
            Dim KSE As IKundeSuchergebnis = Nothing
            Using DB = DatabaseConnection32.CreateDataAccess()
                Dim SQL_SB As SQLStringBuilder = New SQLStringBuilder
                SQL_SB.AppendLine("SELECT ID, Name1, Vorname, Straße, PLZ, Ort, StammkundenCode FROM Adressen")
                SQL_SB.AppendSearchCondition($"StammkundenCode LIKE {SQLStringBuilder.GetTextCondition(StammkundenCode, False, False, True)} ")
                SQL_SB.AppendSearchCondition("Kunde <> 0 ")
                SQL_SB.AppendSearchCondition("Gelöscht = 0 ")
                Dim dt = DB.GetData(SQL_SB.ToString)
                ' A result is returned only for exactly one match; no match and several matches
                ' both give Nothing.
                If dt.Rows.Count = 1 Then
                    Dim row = dt.Rows(0)
                    Dim KundenresultItem = New POS.Touch.KundeSuchergebnis
                    ' Name is Name1 followed by Vorname, separated by one space.
                    KundenresultItem.Name = String.Join(" ", CStr(row("Name1")), CStr(row("Vorname")))
                    KundenresultItem.Nummer = CLng(row("ID"))
                    KundenresultItem.Strasse = CStr(row("Straße"))
                    KundenresultItem.PLZ = CStr(row("PLZ"))
                    KundenresultItem.Ort = CStr(row("Ort"))
                    KSE = KundenresultItem
                End If
            End Using
            Return KSE
        End Function
#End Region


    End Class

End Namespace

' Supplies the touch POS with data from the article database. It checks the connection and reports
' the result by event, loads the main and sub article groups into a WarengruppenCollection, saves
' a group's POS text and colour, and turns a typed search text into product buttons. The
' collection built by GetWarengruppenCollection is what GetProduktButtons and WarengruppeSpeichern
' use to resolve group numbers and IDs. GetProduktButtons tries its search strategies one after
' another on a single connection and returns at the first one that yields rows, so the order of
' its branches decides how a text is read. Each article result is flagged incomplete when more
' than MaxProduktButtons rows came back, and GetTable then trims it.
Imports System.Text
Imports ProduktButton = Mivetia.POS.Touch.ProduktButton
Imports MIVETIA.POS.Touch

Namespace POS.Fakt32.Data
    Partial Public NotInheritable Class DataAccess32

        ''' <summary>
        ''' Upper bound for buttons per search result. A result with more rows is marked
        ''' ErgebnissUnvollstaendig, the price list query fetches one row more than this so the
        ''' overflow can be seen, and GetTable drops the row at this index.
        ''' </summary>
        Private Const MaxProduktButtons As Integer = 1000

        ''' <summary>
        ''' Shared events raised with no sender. CheckDBConnection raises exactly one of the two on
        ''' every call, so subscribers are told the state on each check, not only when it changes.
        ''' </summary>
        Public Shared Event DBConnectionLost As EventHandler(Of EventArgs)
        Public Shared Event DBConnectionOK As EventHandler(Of EventArgs)

        ''' <summary>
        ''' Private constructor: the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Hands the test to DatabaseConnection32, notifies listeners and passes the same result
        ''' back to the caller.
        ''' </summary>
        Public Shared Function CheckDBConnection() As Boolean
            Dim ConnectionOK = DatabaseConnection32.CheckDBConnection()
            If ConnectionOK = True Then
                RaiseEvent DBConnectionOK(Nothing, EventArgs.Empty)
            Else
                RaiseEvent DBConnectionLost(Nothing, EventArgs.Empty)
            End If

            Return ConnectionOK
        End Function

        ''' <summary>
        ''' Builds the group collection in two passes over one connection. The first pass adds the
        ''' active main groups (Status = 0) as items with UntergruppenID 0, and the second adds
        ''' subgroups as items that carry both IDs. Main group items therefore precede all subgroup
        ''' items in Items. A subgroup appears only if at least one article with StatusArtikel below
        ''' 2 uses it, and then once per combination of main group and subgroup.
        ''' </summary>
        Public Shared Function GetWarengruppenCollection() As WarengruppenCollection
            Using Connection = DatabaseConnection32.CreateDataAccess()
                Dim NewWarengruppen = New WarengruppenCollection
                ' GetSortierungArtikelgruppen with argument 1 supplies the ORDER BY expression for
                ' the main groups, and its text goes into the SQL unchanged.
                Dim dtWarengruppen = Connection.GetData(String.Format("SELECT * FROM BezeichnungArtikelgruppen WHERE Status = 0 ORDER BY {0}", GetSortierungArtikelgruppen(Connection, 1)))
                For Each drWarengruppe As DataRow In dtWarengruppen.Rows
                    NewWarengruppen.Items.Add(New WarengruppenCollectionItem With {
                                                                                    .ArtikelgruppenID = CInt(drWarengruppe("ID")),
                                                                                    .UntergruppenID = 0,
                                                                                    .Nummer = CStr(drWarengruppe("Nummer")),
                                                                                    .Bezeichnung = CStr(drWarengruppe("Bezeichnung")),
                                                                                    .Farbe = CInt(drWarengruppe("POSFarbe")),
                                                                                    .AnzeigeText = CStr(drWarengruppe("POSAnzeigetext"))
                                                                                 })
                Next
                ' The subgroup sort (argument 2) is used twice: as the column after "U." in the
                ' subgroup query, and, compared case-insensitively with "Bezeichnung" or "Nummer",
                ' to set SortierungUG. Any other value leaves SortierungUG as the collection set
                ' it.
                Dim Sortierung = GetSortierungArtikelgruppen(Connection, 2)
                Select Case Sortierung.ToUpper
                    Case "Bezeichnung".ToUpper
                        NewWarengruppen.SortierungUG = WarengruppenCollection.SortierungWarengruppe.Bezeichnung
                    Case "Nummer".ToUpper
                        NewWarengruppen.SortierungUG = WarengruppenCollection.SortierungWarengruppe.Nummer
                End Select
                ' Grouping by main group and subgroup gives one row per main group in which a
                ' subgroup is used, however many articles share it, ordered by main group ID and
                ' then by the chosen subgroup column.
                Dim sb As New StringBuilder(100)
                sb.AppendLine("SELECT A.ArtikelgruppenID, U.ID, U.Nummer, U.Bezeichnung")
                sb.AppendLine("FROM Artikelstamm AS A INNER JOIN BezeichnungUntergruppen AS U ON A.UntergruppenID = U.ID")
                sb.AppendLine("WHERE A.StatusArtikel < 2")
                sb.AppendLine("GROUP BY A.ArtikelgruppenID, U.ID, U.Nummer, U.Bezeichnung")
                sb.AppendLine(String.Format("ORDER BY A.ArtikelgruppenID, U.{0}", Sortierung))
                Dim dtUntergruppen = Connection.GetData(sb.ToString())
                ' Subgroup items get no colour or display text; only main groups read POSFarbe and
                ' POSAnzeigetext.
                For Each drUntergruppe As DataRow In dtUntergruppen.Rows
                    NewWarengruppen.Items.Add(New WarengruppenCollectionItem With {
                                                                                    .ArtikelgruppenID = CInt(drUntergruppe("ArtikelgruppenID")),
                                                                                    .UntergruppenID = CInt(drUntergruppe("ID")),
                                                                                    .Nummer = CStr(drUntergruppe("Nummer")),
                                                                                    .Bezeichnung = CStr(drUntergruppe("Bezeichnung"))
                                                                                 })
                Next
                Return NewWarengruppen
            End Using
        End Function

        ''' <summary>
        ''' Writes the display text and colour chosen on the touch screen back to the main group
        ''' row. Warengruppe.ID is resolved through the collection to its ArtikelgruppenID, so the
        ''' ID must be one the collection knows. Loading, changing and updating run in one
        ''' transaction that is committed only at the end.
        ''' </summary>
        Public Shared Sub WarengruppeSpeichern(Warengruppe As IWarengruppenAuswahlItem, Warengruppen As WarengruppenCollection, Einstellungen As IEinstellungenKassa)
            Using Connection = DatabaseConnection32.CreateDataAccess()
                Using Trans = Connection.DBConnection.BeginTransaction()
                    Dim WarengruppeItem = Warengruppen.GetWarengruppe(CInt(Warengruppe.ID))
                    ' The second placeholder sits inside the column list, so SQLSelectDSVer can
                    ' add the columns that SetDSVer fills below, depending on the settings.
                    Dim Table = Connection.GetDataTableWarengruppen(String.Format("SELECT ID, POSFarbe, POSAnzeigetext{1} FROM BezeichnungArtikelgruppen WHERE ID = {0}", WarengruppeItem.ArtikelgruppenID, SQLSelectDSVer(Einstellungen)), Trans)
                    ' Rows(0) assumes the group row exists; an empty table throws here before
                    ' anything is written.
                    Dim dr = Table.Rows(0)
                    dr("POSAnzeigetext") = Warengruppe.Text
                    dr("POSFarbe") = Warengruppe.Farbe
                    ' Must run after the two field changes and before UpdateData so the written
                    ' row carries what SetDSVer sets.
                    SetDSVer(dr, Einstellungen)
                    Connection.UpdateData(Table, Trans)
                    ' If anything above throws, Commit is never reached and the Using blocks
                    ' dispose the transaction and connection without committing.
                    Trans.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reads the search text in a fixed order and returns at the first strategy with rows. The
        ''' order is: full-text search when the text starts with "?" or a group is selected, a
        ''' prefix search in a foreign price list, an EAN lookup for 8 or 13 digits, a "|"-separated
        ''' group path or a Strichcode match, and finally an article number search that strips group
        ''' number prefixes. Returns Nothing when nothing is found, and from several branches as
        ''' soon as a group named in the text does not exist. Eingabetext must not be Nothing, since
        ''' string methods are called on it directly.
        ''' </summary>
        Public Shared Function GetProduktButtons(Eingabetext As String, Produktfotos As IObjectCollection(Of IProduktFoto), Warengruppen As WarengruppenCollection, Einstellungen As IEinstellungenKassa, Fremdpreislisten As IEnumerable(Of IFremdPreisListeInfoData), SelectedNavigationsEbene As INavigationsEbene) As IProduktSuchErgebniss
            Dim WarengruppenID As Long = 0
            Dim UntergruppenID As Long = 0
            Dim sEingabetext = Eingabetext
            Using Connection = DatabaseConnection32.CreateDataAccess()
                Dim IsWarengruppe = False
                Dim Ergebniss = New ProduktSuchErgebniss
                Dim ProduktButtons As New List(Of ProduktButton)
                Dim SQLProduktButtons = GetSQLStringBuilderProduktButton(Einstellungen, True)
                ' Only a selected Warengruppe button narrows the search; Favorit and Uebersicht
                ' buttons and other product button types leave IsWarengruppe False.
                If SelectedNavigationsEbene IsNot Nothing Then
                    Dim WarengruppeItem As WarengruppenCollectionItem = Nothing
                    Select Case SelectedNavigationsEbene.Type
                        Case NavigationsEbeneType.NavigationsButton
                            Select Case SelectedNavigationsEbene.NavigationsButton.Type
                                Case NavigationsButtonType.Favorit
                                                                    'hier sollte nichts zu machen sein
                                Case NavigationsButtonType.Uebersicht
                                                                    'hier auch nicht
                                Case NavigationsButtonType.Warengruppe
                                    IsWarengruppe = True
                                    WarengruppeItem = Warengruppen.GetWarengruppe(CInt(SelectedNavigationsEbene.NavigationsButton.DatensatzID))
                            End Select
                        Case NavigationsEbeneType.ProduktButton
                            If SelectedNavigationsEbene.ProduktButton.Type = ProduktButtonType.Warengruppe Then
                                IsWarengruppe = True
                                WarengruppeItem = Warengruppen.GetWarengruppe(CInt(SelectedNavigationsEbene.ProduktButton.DatensatzID))
                            End If
                    End Select
                    ' If GetWarengruppe returns Nothing, IsWarengruppe stays True while both IDs
                    ' stay 0, so the filter below becomes ArtikelgruppenID = 0.
                    If WarengruppeItem IsNot Nothing Then
                        WarengruppenID = WarengruppeItem.ArtikelgruppenID
                        UntergruppenID = WarengruppeItem.UntergruppenID
                    End If
                End If
                ' With a selected group the whole text is the pattern; otherwise the leading "?"
                ' is stripped, e.g. "?schraube" searches for "schraube".
                If sEingabetext.StartsWith("?", StringComparison.OrdinalIgnoreCase) Or IsWarengruppe Then ' wir suchen in kompletten Artikeln
                    'hier ohne eingeschränkte Anzahl an Rückgabewerten
                    Dim sb = SQLProduktButtons.ToClone
                    Dim SuchBedingung As String
                    If IsWarengruppe Then
                        ' The group filters are added with AND ahead of the bracketed OR list, so
                        ' they apply to every alternative in it.
                        sb.AppendSearchCondition("AND", String.Format("A.ArtikelgruppenID = {0}", WarengruppenID))
                        If UntergruppenID > 0 Then
                            sb.AppendSearchCondition("AND", String.Format("A.UntergruppenID = {0}", UntergruppenID))
                        End If
                        SuchBedingung = sEingabetext
                    Else
                        SuchBedingung = sEingabetext.Remove(0, 1)
                    End If
                    ' One pattern string serves every column below and the lookups in the
                    ' supplier, shop and manufacturer tables.
                    SuchBedingung = SQLStringBuilder.GetTextCondition(SuchBedingung, True, True, True)
                    ' Opens a bracket that the following OR conditions extend; it is closed by the
                    ' Append(") ") after the last lookup, so everything appended in between joins
                    ' the OR list.
                    sb.AppendSearchCondition(String.Format("(A.Nummer LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld1 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld2 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld3 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld4 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld5 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld6 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld7 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld8 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld9 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.FreiesFeld10 LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.Bezeichnung LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.Kurztext LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.Beschreibung LIKE {0}", SuchBedingung))
                    sb.AppendSearchCondition("OR", String.Format("A.Lieferantentext LIKE {0}", SuchBedingung))
                    ' Each supplier row whose Artikelnummer matches adds its article as another OR
                    ' alternative, one clause per matching row, so an article is also found by a
                    ' supplier's number.
                    Dim tbl = Connection.GetData(String.Format("SELECT ArtikelID FROM Lieferanten WHERE Artikelnummer LIKE {0}", SuchBedingung))
                    If tbl.Rows.Count > 0 Then
                        For Each dr As DataRow In tbl.Rows
                            sb.AppendSearchCondition("OR", String.Format("A.ID = {0}", dr("ArtikelID")))
                        Next
                    End If
                    ' Order numbers and manufacturer numbers are consulted only when the shop is
                    ' enabled.
                    If Einstellungen.ShopVerwenden = True Then
                        Dim tbl2 = Connection.GetData(String.Format("SELECT ArtikelID FROM Artikelstamm_Erweitert WHERE Bestellnummer LIKE {0}", SuchBedingung))
                        If tbl2.Rows.Count > 0 Then
                            For Each dr As DataRow In tbl2.Rows
                                sb.AppendSearchCondition("OR", String.Format("A.ID = {0}", dr("ArtikelID")))
                            Next
                        End If
                        Dim tbl3 = Connection.GetData(String.Format("SELECT ArtikelID FROM Herstellernummern WHERE Nummer LIKE {0}", SuchBedingung))
                        If tbl3.Rows.Count > 0 Then
                            For Each dr As DataRow In tbl3.Rows
                                sb.AppendSearchCondition("OR", String.Format("A.ID = {0}", dr("ArtikelID")))
                            Next
                        End If
                    End If
                    sb.Append(") ")
                    Dim Table = Connection.GetData(sb.ToString)
                    ' More than MaxProduktButtons rows flags the result as incomplete before
                    ' GetTable trims it.
                    If Table.Rows.Count > 0 Then
                        If Table.Rows.Count > MaxProduktButtons Then
                            Ergebniss.ErgebnissUnvollstaendig = True
                        End If
                        Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(Table), Produktfotos, Warengruppen, Einstellungen)
                        Return Ergebniss
                    ElseIf Table.Rows.Count = 0 Then
                        ' An empty search inside a selected group ends the whole search. An empty
                        ' "?" search falls through to the strategies below, with the "?" still in
                        ' the text.
                        If IsWarengruppe Then
                            Return Nothing
                        End If
                    End If
                End If
                ' Foreign price list search. Lists are ordered by prefix length, longest first, so
                ' the longest Gruppe that begins the text wins: with prefixes "F" and "FP", the
                ' text "FP12" selects "FP" and leaves "12".
                If Einstellungen.EinstellungenPreise.FremdpreislistenVerwenden = True Then
                    ' eine besondere Suche erfolgt über Fremdpreislisten
                    Dim PreislisteStartsSearchText = Fremdpreislisten.OrderByDescending(Function(l) l.Gruppe.Length).Where(Function(l) sEingabetext.StartsWith(l.Gruppe, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                    If PreislisteStartsSearchText IsNot Nothing Then ' das ist der Normalfall
                        '                                               wir suchen eine Preisliste, deren Prefix als Präfix in dem Sucheingabetext verwendent wurde

                        'Suchtext ohne Präfix
                        Dim Suchtext = sEingabetext.Remove(0, PreislisteStartsSearchText.Gruppe.Length)
                        ' An optional "?" after the prefix is dropped, so "FP?12" searches like
                        ' "FP12".
                        If Suchtext.StartsWith("?", StringComparison.OrdinalIgnoreCase) Then Suchtext = Suchtext.Remove(0, 1)
                        ' Each list has its own table named after its Bezeichnung, which is
                        ' inserted into the SQL as it stands.
                        Dim PreislisteTable = String.Format("Preisliste_{0}", PreislisteStartsSearchText.Bezeichnung)

                        'wurden die Warengruppen bereits aus der Preisliste gelesen?
                        If PreislisteStartsSearchText.WarengruppeBereitsAusgelesen = False Then
                            ' Nein, also wird die Liste gefüllt
                            Dim WarengruppenListe = New List(Of String)
                            ' The distinct Warengruppe values of the table are read once per list
                            ' info object and kept on it, so later searches against the same list
                            ' skip this query.
                            Dim dtWarengruppen = Connection.GetData(String.Format("SELECT Warengruppe FROM {0} GROUP BY Warengruppe", PreislisteTable))
                            If dtWarengruppen.Rows.Count > 0 Then
                                For Each dr As DataRow In dtWarengruppen.Rows
                                    Dim strWarengruppe = CStr(dr("Warengruppe"))
                                    WarengruppenListe.Add(strWarengruppe)
                                Next
                            End If
                            ' The cache and its flag live on the list info object from
                            ' Fremdpreislisten, so they last as long as the caller keeps that
                            ' object.
                            PreislisteStartsSearchText.Warengruppen = WarengruppenListe
                            PreislisteStartsSearchText.WarengruppeBereitsAusgelesen = True
                        End If

                        ' in der Warengruppenliste nach einer Gruppe schauen, die als Präfix im Suchtext steht
                        Dim Warengruppe = PreislisteStartsSearchText.Warengruppen.Where(Function(g) Suchtext.StartsWith(g, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

                        ' The group taken is the first cached value that begins the remaining
                        ' text, in the order the query returned them rather than the longest. With
                        ' groups "A" and "AB", the text "AB7" can yield "A" and leave "B7".
                        If Warengruppe IsNot Nothing Then
                            'wenn ja, dann wird ein Suchtext (ein neuer) erstellt, der nicht die Warengruppe enthält
                            Suchtext = Suchtext.Remove(0, Warengruppe.Length)
                        End If

                        ' Each condition is added only when its part is present. With neither a
                        ' group nor remaining text, the query returns the first MaxProduktButtons
                        ' + 1 rows of the whole list in the given order.
                        Dim SQLPreislisteBuilder = New SQLStringBuilder
                        If Warengruppe IsNot Nothing Then
                            SQLPreislisteBuilder.AppendSearchCondition(String.Format("Warengruppe LIKE {0}", SQLStringBuilder.GetTextCondition(Warengruppe, False, False, True)))
                        End If
                        ' The bracket opened here is closed inside the Artikelnummer condition, so
                        ' the OR stays among the text alternatives and does not bypass the group
                        ' filter.
                        If String.IsNullOrEmpty(Suchtext) = False Then
                            SQLPreislisteBuilder.AppendSearchCondition(String.Format("(Text LIKE {0}", SQLStringBuilder.GetTextCondition(Suchtext, True, True, True)))
                            SQLPreislisteBuilder.AppendSearchCondition("OR", String.Format("Artikelnummer LIKE {0})", SQLStringBuilder.GetTextCondition(Suchtext, True, True, True)))
                        End If
                        SQLPreislisteBuilder.AppendLine(" ORDER BY Warengruppe, Artikelnummer ")

                        'es ist schon ein Unterschied, ob in der Warengruppe gesucht wird, oder nur die Warengruppe angezeigt soll
                        Dim Table = Connection.GetData(String.Format("SELECT TOP {0} * FROM {1} {2}", MaxProduktButtons + 1, PreislisteTable, SQLPreislisteBuilder.ToString))

                        ' With no rows the search continues with the EAN and number strategies,
                        ' still using the full original text including the prefix.
                        If Table.Rows.Count > 0 Then
                            If Table.Rows.Count > MaxProduktButtons Then
                                Ergebniss.ErgebnissUnvollstaendig = True
                            End If
                            ' Price list rows use the overload that takes the PreislisteID instead
                            ' of photos and groups.
                            Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(Table), PreislisteStartsSearchText.PreislisteID, Einstellungen)
                            Return Ergebniss
                        End If

                    End If
                End If
                ' EAN search runs only for all-digit texts of exactly 8 or 13 characters, e.g.
                ' "40123455"; a 12-digit text skips it.
                If Extensions.IsDigit(sEingabetext) = True AndAlso (sEingabetext.Count = 8 Or sEingabetext.Count = 13) Then
                    ' eine EAN-Suche soll erfolgen
                    Dim sbEAN = SQLProduktButtons.ToClone
                    ' The article's own EAN column is tried first, with the digits inserted into
                    ' the SQL unquoted.
                    sbEAN.AppendSearchCondition(String.Format("EAN = {0}", sEingabetext))
                    Dim tbl = Connection.GetData(sbEAN.ToString)
                    If tbl.Rows.Count > 0 Then
                        'Fall 1: EAN ist im Sortiment und gefunden
                        If tbl.Rows.Count > MaxProduktButtons Then
                            Ergebniss.ErgebnissUnvollstaendig = True
                        End If
                        Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(tbl), Produktfotos, Warengruppen, Einstellungen)
                        Return Ergebniss
                    Else
                        ' Fall 2: EAN ist evtl ein Lieferantenartikel, also suchen wir weiter in den EAN-Nummern
                        Dim sbLieferantEAN = New SQLStringBuilder
                        ' Failing that, the EANNummern table maps the code to an article; only the
                        ' first matching row's ArtikelID is used.
                        sbLieferantEAN.AppendLine(String.Format("SELECT ArtikelID FROM EANNummern WHERE EANNummer = {0}", sEingabetext))
                        Dim tblLieferanten = Connection.GetData(sbLieferantEAN.ToString)
                        If tblLieferanten.Rows.Count > 0 Then
                            'EAN gefunden, hat ArtikelID
                            Dim drArtikelID = tblLieferanten.Rows(0)
                            ' Looks up the mapped article with the base product button query; if
                            ' it yields nothing, the search goes on below.
                            SQLProduktButtons.AppendSearchCondition(String.Format("A.ID = {0}", drArtikelID("ArtikelID")))
                            Dim tblArtikel = Connection.GetData(SQLProduktButtons.ToString)
                            If tblArtikel.Rows.Count > 0 Then
                                If tblArtikel.Rows.Count > MaxProduktButtons Then
                                    Ergebniss.ErgebnissUnvollstaendig = True
                                End If
                                Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(tblArtikel), Produktfotos, Warengruppen, Einstellungen)
                                Return Ergebniss
                            End If
                        End If
                    End If
                End If
                ' Texts containing "|" are read as a group path. Empty parts are dropped, so
                ' "10||5" has two parts, while "10|" has one and is handled like text without a
                ' separator.
                Dim sbSearchStrich = SQLProduktButtons.ToClone
                Dim Trennzeichen = New String() {"|"}
                Dim Suchteile = sEingabetext.Split(Trennzeichen, StringSplitOptions.RemoveEmptyEntries)
                If Suchteile.Count > 1 Then
                    Select Case Suchteile.Count
                        Case 2
                            ' Two parts mean a main group matched by exact Nummer, then an article
                            ' number pattern within it. An unknown group number ends the search
                            ' with Nothing.
                            Dim Artikelgruppe = Warengruppen.Items.Where(Function(w) w.UntergruppenID = 0 AndAlso w.Nummer = Suchteile(0)).FirstOrDefault
                            If Artikelgruppe Is Nothing Then
                                Return Nothing
                            End If
                            sbSearchStrich.AppendSearchCondition(String.Format("A.ArtikelgruppenID = {0}", Artikelgruppe.ArtikelgruppenID))
                            sbSearchStrich.AppendSearchCondition(String.Format("A.Nummer LIKE {0}", SQLStringBuilder.GetTextCondition(Suchteile(1), False, False, True)))
                        ' Three parts mean main group, subgroup belonging to it, then article
                        ' number: "10|5|123" filters on main group "10" and its subgroup "5" and
                        ' matches "123". Either group being unknown returns Nothing.
                        Case 3
                            Dim Hauptgruppe = Warengruppen.Items.Where(Function(w) w.UntergruppenID = 0 AndAlso w.Nummer = Suchteile(0)).FirstOrDefault
                            If Hauptgruppe Is Nothing Then
                                Return Nothing
                            End If
                            Dim Untergruppe = Warengruppen.Items.Where(Function(w) w.ArtikelgruppenID = Hauptgruppe.ArtikelgruppenID AndAlso w.UntergruppenID > 0 AndAlso w.Nummer = Suchteile(1)).FirstOrDefault
                            If Untergruppe Is Nothing Then
                                Return Nothing
                            End If
                            sbSearchStrich.AppendSearchCondition(String.Format("A.ArtikelgruppenID = {0}", Hauptgruppe.ArtikelgruppenID))
                            sbSearchStrich.AppendSearchCondition(String.Format("A.UntergruppenID = {0}", Untergruppe.UntergruppenID))
                            sbSearchStrich.AppendSearchCondition(String.Format("A.Nummer LIKE {0}", SQLStringBuilder.GetTextCondition(Suchteile(2), False, False, True)))
                        ' Four or more parts end the search with Nothing.
                        Case Else
                            Return Nothing
                    End Select
                    ' No hit in the group path falls through to the number search below, with the
                    ' "|" still in the text.
                    Dim tblGruppe = Connection.GetData(sbSearchStrich.ToString)
                    If tblGruppe.Rows.Count > 0 Then
                        If tblGruppe.Rows.Count > MaxProduktButtons Then
                            Ergebniss.ErgebnissUnvollstaendig = True
                        End If
                        Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(tblGruppe), Produktfotos, Warengruppen, Einstellungen)
                        Return Ergebniss
                    End If
                Else
                    'hier will jemand wohl die eigene Artikelnummer durchsuchen
                    sbSearchStrich.AppendSearchCondition(String.Format("A.Strichcode LIKE {0}", SQLStringBuilder.GetTextCondition(sEingabetext, False, False, True)))
                    ' Single-part text is matched against Strichcode; no hit falls through.
                    Dim tblStrich = Connection.GetData(sbSearchStrich.ToString)
                    If tblStrich.Rows.Count > 0 Then
                        If tblStrich.Rows.Count > MaxProduktButtons Then
                            Ergebniss.ErgebnissUnvollstaendig = True
                        End If
                        Ergebniss.ProduktButtons = CreateProduktButtons(GetTable(tblStrich), Produktfotos, Warengruppen, Einstellungen)
                        Return Ergebniss
                    End If
                End If
                'wenn oben etwas gefunden wurde, wird hier unten nicht weitergemacht
                'nachfolgend wird nun pauschal ein Suchtext wie z.B. 1-1 erwartet

                'wir suchen daraufhin die Warengruppen zu den Ziffern
                Dim SuchtextNummer = sEingabetext
                ' IDs of groups recognised as number prefixes; 0 means no filter is added.
                Dim SuchArtikelgruppenID As Long = 0
                Dim SuchUntergruppenID As Long = 0
                Dim sbNummer = SQLProduktButtons.ToClone
                ' Prefix decomposition runs only when Artikelsuche is 0; otherwise the whole text
                ' is the number pattern.
                If Einstellungen.Artikelsuche = 0 Then
                    ' Takes the first main group whose Nummer begins the text, in collection order
                    ' rather than the longest. With main group "1" and its subgroup "2", the text
                    ' "1234" becomes both group filters plus the pattern "34".
                    Dim WarengruppenItemArtikelgruppe = Warengruppen.Items.Where(Function(w) w.UntergruppenID = 0 AndAlso SuchtextNummer.StartsWith(w.Nummer)).FirstOrDefault
                    If WarengruppenItemArtikelgruppe IsNot Nothing Then
                        SuchArtikelgruppenID = WarengruppenItemArtikelgruppe.ArtikelgruppenID
                        SuchtextNummer = SuchtextNummer.Remove(0, WarengruppenItemArtikelgruppe.Nummer.Count)
                        ' The subgroup must belong to the main group just found, and it is matched
                        ' against what remains after that group's number.
                        Dim WarengruppenItemUntergruppe = Warengruppen.Items.Where(Function(w) w.ArtikelgruppenID = WarengruppenItemArtikelgruppe.ArtikelgruppenID AndAlso w.UntergruppenID > 0 AndAlso SuchtextNummer.StartsWith(w.Nummer)).FirstOrDefault
                        If WarengruppenItemUntergruppe IsNot Nothing Then
                            SuchUntergruppenID = WarengruppenItemUntergruppe.UntergruppenID
                            SuchtextNummer = SuchtextNummer.Remove(0, WarengruppenItemUntergruppe.Nummer.Count)
                        End If
                    End If
                End If
                If SuchArtikelgruppenID > 0 Then
                    sbNummer.AppendSearchCondition(String.Format("A.ArtikelgruppenID = {0}", SuchArtikelgruppenID))
                End If
                If SuchUntergruppenID > 0 Then
                    sbNummer.AppendSearchCondition(String.Format("A.UntergruppenID = {0}", SuchUntergruppenID))
                End If
                ' Whatever text remains after the prefixes are cut off becomes the number pattern,
                ' and hits are sorted by Nummer.
                sbNummer.AppendSearchCondition(String.Format("A.Nummer LIKE {0}", SQLStringBuilder.GetTextCondition(SuchtextNummer, False, True, True)))
                sbNummer.AppendLine(" ORDER BY A.Nummer")
                Dim tblNummer = Connection.GetData(sbNummer.ToString)
                ' If the prefix-reduced search finds nothing, the whole original text is tried as
                ' a number pattern without group filters. SuchArtikelgruppenID keeps its value for
                ' the step below.
                If tblNummer.Rows.Count = 0 Then
                    SQLProduktButtons.AppendSearchCondition(String.Format("A.Nummer LIKE {0}", SQLStringBuilder.GetTextCondition(sEingabetext, False, True, True)))
                    SQLProduktButtons.AppendLine(" ORDER BY A.Nummer")
                    tblNummer = Connection.GetData(SQLProduktButtons.ToString)
                End If
                ' Decided before any rows are removed, so a single hit is never turned into a
                ' group button.
                Dim EinzelnerTreffer = tblNummer.Rows.Count = 1
                If tblNummer.Rows.Count > 0 Then
                    ' When a group was recognised and several articles were found, articles whose
                    ' subgroup differs from the searched one are shown as one group button per
                    ' group instead of individually. Rows with UntergruppenID 0 or the searched
                    ' subgroup stay as articles.
                    If SuchArtikelgruppenID > 0 And Not EinzelnerTreffer Then
                        Dim AndereUntergruppen = New List(Of DataRow)
                        For Each dr As DataRow In tblNummer.Rows
                            Dim ZeileUntergruppenID = CInt(dr("UntergruppenID"))
                            If ZeileUntergruppenID > 0 AndAlso ZeileUntergruppenID <> SuchUntergruppenID Then
                                AndereUntergruppen.Add(dr)
                            End If
                        Next
                        If AndereUntergruppen.Count > 0 Then
                            Dim Auswahl = New WarengruppenAuswahl
                            Warengruppen.InitializeWarengruppenAuswahl(Auswahl)
                            Dim HinzugefuegteGruppen = New List(Of WarengruppenCollectionItem)
                            For Each drGruppe As DataRow In AndereUntergruppen
                                ' Each distinct group gets one button; later rows of the same
                                ' group are only removed.
                                Dim GruppenItem = Warengruppen.GetWarengruppe(CLng(drGruppe("ArtikelgruppenID")), CLng(drGruppe("UntergruppenID")))
                                If Not HinzugefuegteGruppen.Contains(GruppenItem) Then
                                    HinzugefuegteGruppen.Add(GruppenItem)
                                    Dim AuswahlItem = Auswahl.GetItem(Warengruppen.GetDatensatzID(GruppenItem))
                                    ProduktButtons.Add(ProduktButton.CreateWarengruppenButton(AuswahlItem))
                                End If
                                ' Every row from another subgroup is removed from the table,
                                ' whether or not it created a button, so it does not also appear
                                ' as an article.
                                tblNummer.Rows.Remove(drGruppe)
                            Next
                        End If
                    End If
                    ' Checked after the removals, so only the remaining article rows count toward
                    ' the limit.
                    If tblNummer.Rows.Count > MaxProduktButtons Then
                        Ergebniss.ErgebnissUnvollstaendig = True
                    End If
                    ' Group buttons come first, followed by the article buttons.
                    ProduktButtons.AddRange(CreateProduktButtons(GetTable(tblNummer), Produktfotos, Warengruppen, Einstellungen))
                    Ergebniss.ProduktButtons = ProduktButtons
                    Return Ergebniss
                End If
            End Using
            ' Reached only when the final number search also finds nothing, after the Using has
            ' closed the connection.
            Return Nothing
        End Function

        ''' <summary>
        ''' Removes the row at index MaxProduktButtons and returns the same table instance, so 1001
        ''' rows become 1000. Callers set ErgebnissUnvollstaendig from the untrimmed count before
        ''' calling this.
        ''' </summary>
        Private Shared Function GetTable(Table As DataTable) As DataTable
            If Table.Rows.Count > MaxProduktButtons Then
                Table.Rows.Remove(Table.Rows(MaxProduktButtons))
            End If
            Return Table
        End Function


    End Class
End Namespace

' Reads and writes point-of-sale data: customer searches and notes, a per-user setting, table
' areas, parked receipts, foreign price lists, scale articles and receipt lists for one day. Each
' public method opens its own DatabaseConnection32 in a Using block and builds SQL text, often
' with SQLStringBuilder. It loads a DataTable and maps the rows onto business objects from the
' touch layer. Writes run in a transaction on that same connection and are committed only after
' UpdateData returns, so an exception leaves them uncommitted. GetPOSBelegInfo uses the private
' helpers GetFiliallagerID and FormularnummerBilden, and GetGeparkteBons passes its open
' connection to GetGeparktePositionen.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports MIVETIA.POS.Fakt32.Data
Imports MIVETIA.POS.Fakt32.BusinessLogic
Imports MIVETIA.POS.Touch
Imports MIVETIA.POS.Touch.EnumsTouch

Namespace POS.Fakt32.Data

    Partial Public NotInheritable Class DataAccess32


        ''' <summary>
        ''' Adds one condition for each filled filter field, then always restricts the search to
        ''' rows flagged as customer and not deleted, sorted by name, first name and place. More
        ''' than 100 hits, or none, throws a MIVETIAException with a message for the user. Otherwise
        ''' each row becomes a KundeSuchergebnis, and the total count of active customers is
        ''' returned with the results.
        ''' </summary>
        Public Shared Function GetKunden(ByVal Filter As IFilterKundeSuchen) As IKundenSucheData

            Dim KundeSuchdata As New KundenSucheData
            Dim KundeSuchErgebnisse As New List(Of IKundeSuchergebnis)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()

                Dim SQL As New SQLStringBuilder
                ' Fetching 101 rows, one more than allowed, lets the check after the query tell an
                ' overfull result from exactly 100 hits without counting every match.
                SQL.AppendLine("SELECT TOP 101 * FROM Adressen")

                If Not String.IsNullOrEmpty(Filter.Name) Then
                    ' Name1 and Vorname are joined with a space before matching, so a single
                    ' search text can span both columns.
                    SQL.AppendSearchCondition(String.Format("Name1 + ' ' + Vorname LIKE {0} ",
                                                            SQLStringBuilder.GetTextCondition(Filter.Name, False, True, True)))
                End If

                If Not String.IsNullOrEmpty(Filter.Nummer) Then
                    Dim strNummer As String = Filter.Nummer


                    ' A number with the "$A$" prefix, for example "$A$1234", is cut to "1234"
                    ' before the digit check.
                    If strNummer.StartsWith("$A$") Then
                        strNummer = strNummer.Remove(0, 3)
                    End If

                    ' Input that is not all digits, for example "12a", adds no ID condition, and
                    ' the search then runs on the other fields only. A digit string too long for a
                    ' Long makes CLng throw.
                    If strNummer.IsDigit Then
                        SQL.AppendSearchCondition(String.Format("ID = {0} ",
                                                                CLng(strNummer)))
                    End If

                End If

                If Not String.IsNullOrEmpty(Filter.PLZ) Then
                    SQL.AppendSearchCondition(String.Format("PLZ LIKE {0} ",
                                                            SQLStringBuilder.GetTextCondition(Filter.PLZ, False, True, True)))
                End If

                If Not String.IsNullOrEmpty(Filter.Ort) Then
                    SQL.AppendSearchCondition(String.Format("Ort LIKE {0} ",
                                                            SQLStringBuilder.GetTextCondition(Filter.Ort, False, True, True)))
                End If

                If Not String.IsNullOrEmpty(Filter.VollText) Then
                    ' The parenthesis opened before Name1 is closed by the second ")" of the
                    ' Ansprechpartner condition below. This keeps all the OR alternatives in one
                    ' group, so the customer and deleted conditions added later apply to each of
                    ' them.
                    SQL.AppendSearchCondition(String.Format("(Name1 + ' ' + Vorname + ' ' + Name2 + ' ' + Name3 + ' ' + Titel + ' ' + Anrede + ' ' + Straße + ' ' + Ort + ' ' + UIDNummer + ' ' + Telefon1 + ' ' + Telefon2 + ' ' + FAXNummer + ' ' + EMailAdresse + ' ' + Briefanrede + ' ' + FreiesFeld1 + ' ' + FreiesFeld2 + ' ' + FreiesFeld3 + ' ' + FreiesFeld4 + ' ' + FreiesFeld5 + ' ' + StammkundenCode LIKE {0} ",
                                                            SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                    SQL.AppendSearchCondition("OR", String.Format("GLN LIKE {0}",
                                                        SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                    SQL.AppendSearchCondition("OR", String.Format("Lieferadresse LIKE {0}",
                                                        SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                    SQL.AppendSearchCondition("OR", String.Format("Notizen LIKE {0}",
                                                        SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                    SQL.AppendSearchCondition("OR", String.Format("Rechnungsanschrift LIKE {0}",
                                                        SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                    ' Also matches addresses whose contact persons contain the text in name,
                    ' department, phone, fax or e-mail.
                    SQL.AppendSearchCondition("OR", String.Format("ID IN (SELECT AdressenID FROM Ansprechpartner WHERE [Name] + ' ' + Abteilung + ' ' + Telefon1 + ' ' + Telefon2 + ' ' + FAXNummer + ' ' + Emailadresse LIKE {0} ))",
                                                        SQLStringBuilder.GetTextCondition(Filter.VollText, True, True, True)))
                End If
                ' Added after every filter. With no filter filled, the query covers all active
                ' customers and is rejected if there are more than 100.
                SQL.AppendSearchCondition("Kunde <> 0 ")
                SQL.AppendSearchCondition("Gelöscht = 0 ")

                SQL.AppendLine("ORDER BY Name1, Vorname, Ort")

                Dim tblKunden As DataTable
                tblKunden = DB.GetData(SQL.ToString)
                If tblKunden.Rows.Count > 100 Then
                    Throw New MIVETIAException("Ich kann nicht alle Adressen anzeigen. Suche bitte einengen!")
                End If

                If tblKunden.Rows.Count = 0 Then
                    Throw New MIVETIAException("Keine entsprechende Adresse gefunden!")
                End If
                For Each dr As DataRow In tblKunden.Rows

                    ' The display name is Name1 and Vorname joined by a space. Liefersperre is
                    ' passed on with the other fields for the caller.
                    KundeSuchErgebnisse.Add(New KundeSuchergebnis With {
                                            .Name = String.Join(" ", New String() {dr.Item("Name1"), dr.Item("Vorname")}),
                                            .Nummer = dr.Item("ID"),
                                            .Strasse = dr.Item("Straße"),
                                            .PLZ = dr.Item("PLZ"),
                                            .Ort = dr.Item("Ort"),
                                            .Liefersperre = dr.Item("Liefersperre")
                                                })
                Next

                ' Runs a separate command on the same connection and ignores every filter, so
                ' KundenStammCountInfo is the size of the whole active customer base, not the
                ' number of hits.
                Dim CmdCountVKs As System.Data.IDbCommand = DB.DBConnection.CreateCommand()
                CmdCountVKs.CommandText = "SELECT COUNT (ID) FROM Adressen WHERE ID > 0 AND Kunde <> 0 AND Gelöscht = 0"
                KundeSuchdata.KundenStammCountInfo = CmdCountVKs.ExecuteScalar
            End Using

            KundeSuchdata.KundeSuchergebnis = KundeSuchErgebnisse
            Return KundeSuchdata
        End Function

        ''' <summary>
        ''' Reads Notizen for one address ID. Any row count other than one, including zero, throws a
        ''' MIVETIAException. The value is read before the Using block disposes the connection.
        ''' </summary>
        Public Shared Function GetKundenNotizen(ByVal KundenID As Long) As String


            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
                Dim SQL As New SQLStringBuilder
                SQL.AppendLine(String.Format("SELECT Notizen FROM Adressen WHERE ID = {0}",
                                             KundenID))

                Dim dt As DataTable = DB.GetData(SQL.ToString)

                If dt.Rows.Count <> 1 Then
                    Throw New MIVETIAException("Es wurden mehrere Notizen Ergebnisse gefunden")
                End If

                Return dt.Rows(0).Item("Notizen")


            End Using

        End Function

        ''' <summary>
        ''' Loads the address row through GetDataTableAdressen inside a transaction, overwrites
        ''' Notizen and writes it back with UpdateData before committing. More than one row throws.
        ''' With no matching row, the access to the first row throws, so nothing is written and the
        ''' transaction is disposed without a commit.
        ''' </summary>
        Public Shared Sub KundenNotizenSpeichern(ByVal KundenID As Long, ByVal Notizen As String)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Using DBTrans As IDbTransaction = DB.DBConnection.BeginTransaction
                    Dim dt As DataTable = DB.GetDataTableAdressen(String.Format("SELECT Notizen, ID FROM Adressen WHERE ID = {0}",
                                                                                KundenID), DBTrans)
                    If dt.Rows.Count > 1 Then
                        Throw New InvalidOperationException("Es wurden mehrere Notizen Ergebnisse gefunden")
                    End If

                    dt.Rows(0).Item("Notizen") = Notizen

                    DB.UpdateData(dt, DBTrans)

                    DBTrans.Commit()
                End Using
            End Using

        End Sub
        ''' <summary>
        ''' Stores a Boolean per user in Benutzerdaten, keyed by BenutzerID and ProgrammteilID 31,
        ''' as the text "1" or "0". It updates the existing row or inserts one, all inside a
        ''' transaction.
        ''' </summary>
        Public Shared Sub EinstellungNotizblockAufrufSpeichern(ByVal VerkaeuferID As Long, ByVal Value As Boolean)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Using DBTrans As IDbTransaction = DB.DBConnection.BeginTransaction
                    Dim dt As DataTable = DB.GetData(String.Format("SELECT * FROM Benutzerdaten WHERE BenutzerID={0} AND ProgrammteilID=31", VerkaeuferID), DBTrans)
                    dt.TableName = "Benutzerdaten"
                    If dt.Rows.Count > 1 Then
                        Throw New InvalidOperationException("Es wurden mehrere Ergebnisse gefunden")
                    End If
                    Dim strWert As String = "0"
                    If Value = True Then
                        strWert = "1"
                    End If
                    ' With no row present, a new row is added with ID 0 and both key columns.
                    ' Either way exactly one row sits at index 0 afterwards, so the assignment
                    ' below serves both the insert case and the update case.
                    If dt.Rows.Count = 0 Then
                        Dim dr As DataRow
                        dr = dt.NewRow
                        dr.Item("ID") = 0
                        dr.Item("BenutzerID") = VerkaeuferID
                        dr.Item("ProgrammteilID") = 31
                        dt.Rows.Add(dr)
                    End If
                    dt.Rows(0).Item("Einstellung") = strWert

                    DB.UpdateData(dt, DBTrans, True)

                    DBTrans.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loads table areas that either have a fixed count or are freely defined. For a free area,
        ''' the table count is the number of its POSBezeichnungTische rows, ordered by ID, and their
        ''' names and IDs are passed along. A free area with no named tables gets count 0 and a
        ''' Nothing list. A fixed area uses Anzahl and also gets Nothing as its list.
        ''' </summary>
        Public Shared Function GetTischBereiche() As IEnumerable(Of ITischBereich)

            Dim TischBereicheList As New List(Of ITischBereich)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Dim SQL As New SQLStringBuilder
                SQL.AppendLine("SELECT * FROM POSBereichTische WHERE Anzahl > 0 OR FreiDefinierbar = 1")

                Dim tbl As DataTable = DB.GetData(SQL.ToString)


                For Each dr As DataRow In tbl.Rows

                    Dim intAnzahlTische As Integer = 0
                    ' Reset for each area, so names from one area never carry over into the next.
                    Dim BezeichnungTischeList As List(Of IBezeichnungTischeData) = Nothing
                    If CInt(dr.Item("FreiDefinierbar")) = 1 Then
                        Dim tblBT As DataTable = DB.GetData(String.Format("SELECT * FROM POSBezeichnungTische WHERE TischBereichID = {0} ORDER BY ID",
                                                                                   CLng(dr.Item("ID"))))
                        If tblBT.Rows.Count > 0 Then
                            intAnzahlTische = tblBT.Rows.Count
                            BezeichnungTischeList = New List(Of IBezeichnungTischeData)
                            For Each drBT As DataRow In tblBT.Rows
                                BezeichnungTischeList.Add(
                                    New BezeichnungTischeData(
                                    drBT.Item("Bezeichnung"),
                                    drBT.Item("ID")))
                            Next

                        End If

                    Else
                        intAnzahlTische = dr.Item("Anzahl")
                    End If

                    TischBereicheList.Add(
                        New TischBereich(intAnzahlTische,
                                         dr.Item("Bezeichnung"),
                                         dr.Item("ID"),
                                         dr.Item("AbNummer"),
                                         BezeichnungTischeList))

                Next
            End Using

            Return TischBereicheList

        End Function


        ''' <summary>
        ''' Loads every parked position first, grouped by bon ID, on the same connection. It then
        ''' reads the parked bons of this register's branch store, plus those with FiliallagerID 0,
        ''' sorted by ID, and attaches to each bon the positions stored under its ID.
        ''' </summary>
        Public Shared Function GetGeparkteBons(ByVal EinstellungenKassa As IEinstellungenKassa) As IEnumerable(Of IGeparkterBon)

            Dim GeparkteBonList As New List(Of IGeparkterBon)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Dim GeparktePosList As Dictionary(Of Long, List(Of IGeparktePosition)) = GetGeparktePositionen(DB, EinstellungenKassa)

                Dim SQL As New SQLStringBuilder
                SQL.AppendLine(String.Format("SELECT * FROM POSGeparkteBons WHERE (FiliallagerID = 0 OR FiliallagerID = {0})",
                                             EinstellungenKassa.FiliallagerID))
                SQL.AppendLine("ORDER BY ID")

                Dim tbl As DataTable = DB.GetData(SQL.ToString)
                For Each dr As DataRow In tbl.Rows

                    Dim GeparkterBonItem As IGeparkterBon = GeparkterBon.CreateVorhandenenBon(dr.Item("ID"),
                                                                      dr.Item("AdressenID"),
                                                                      dr.Item("AnzahlPositionen"),
                                                                      dr.Item("BenutzerID"),
                                                                      dr.Item("Betrag"),
                                                                      dr.Item("TischBereichID"),
                                                                      dr.Item("TischNummer"),
                                                                      dr.Item("Text"),
                                                                      dr.Item("TischBezeichnungID"))

                    ' A bon without parked positions keeps the Positionen collection that
                    ' CreateVorhandenenBon gave it. Positions whose bon ID is not among the loaded
                    ' bons are never attached.
                    If GeparktePosList.ContainsKey(GeparkterBonItem.ID) Then
                        For Each p As IGeparktePosition In GeparktePosList.Item(GeparkterBonItem.ID)
                            GeparkterBonItem.Positionen.Add(p)
                        Next
                    End If


                    GeparkteBonList.Add(GeparkterBonItem)
                Next
            End Using

            Return GeparkteBonList

        End Function

        ''' <summary>
        ''' Returns ID, group and name of each row in ÜbersichtFremdPreislisten, in the order the
        ''' query returns them.
        ''' </summary>
        Public Shared Function GetFremdPreisListenInfoData(ByVal EinstellungenKassa As IEinstellungenKassa) As IEnumerable(Of IFremdPreisListeInfoData)

            Dim FremdPreisListeInfoDataList As New List(Of IFremdPreisListeInfoData)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Dim tblFPL As DataTable = DB.GetData(String.Format("SELECT ID, Bezeichnung, Gruppe FROM ÜbersichtFremdPreislisten"))

                For Each drFPL As DataRow In tblFPL.Rows
                    Dim FremdPreisListenInfo As New FremdPreisListeInfoData
                    FremdPreisListenInfo.PreislisteID = drFPL.Item("ID")
                    FremdPreisListenInfo.Gruppe = drFPL.Item("Gruppe")
                    FremdPreisListenInfo.Bezeichnung = drFPL.Item("Bezeichnung")
                    FremdPreisListeInfoDataList.Add(FremdPreisListenInfo)

                Next

            End Using

            Return FremdPreisListeInfoDataList

        End Function


        ''' <summary>
        ''' Loads active articles (StatusArtikel below 2) whose Waagen_Einstellung exceeds 999, so
        ''' its text form has at least four characters. The character positions are read as follows:
        ''' index 1 gives the EAN length, index 2 the content, index 3 the weighting, and the last
        ''' character the minus flag. For example, 17141 gives LaengeEAN 7, Inhalt Menge, Gewichtung
        ''' 4 and Minus True.
        ''' </summary>
        Public Shared Function GetWaagenArtikelInfoData(ByVal EinstellungenKassa As IEinstellungenKassa) As IEnumerable(Of IWaagenArtikelInfoData)

            Dim WaagenArtikelListe As New List(Of IWaagenArtikelInfoData)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Dim WaagenArtikel As DataTable = DB.GetData(String.Format("SELECT ID, Waagen_Einstellung, Waagen_EANNummer FROM Artikelstamm WHERE Waagen_Einstellung > 999 AND StatusArtikel < 2"))
                For Each drWaagenArtikel As DataRow In WaagenArtikel.Rows
                    Dim WaagenArtikelInfo As New WaagenArtikelInfoData
                    WaagenArtikelInfo.ArtikelID = drWaagenArtikel.Item("ID")
                    WaagenArtikelInfo.Waagen_EANNummer = drWaagenArtikel.Item("Waagen_EANNummer")
                    Dim strWaagenArtikelEinstellung As String = drWaagenArtikel.Item("Waagen_Einstellung")
                    'Einstellungen Waagen Artikel
                    'Wenn Individuell Einstellungen Waagen Artikel setzen:
                    If EinstellungenKassa.EinstellungenWaagenArtikel.Individuell Then

                        ' Used only when the register is set to individual scale settings; each
                        ' article's own digits then decide its values.
                        With WaagenArtikelInfo.EinstellungenWaagenArtikel

                            .WaagenArtikelVerwenden = True
                            'Kennzeichnen, dass Individuelle Einstellung
                            .Individuell = True
                            'Länge EAN 5 = 5 Stellen
                            '           6 = 6 Stellen
                            '           7 = 7 Stellen

                            .LaengeEAN = strWaagenArtikelEinstellung.Substring(1, 1)

                            'Inhalt des Codes 0 = Preis
                            '                 1 = Menge
                            Select Case CInt(strWaagenArtikelEinstellung.Substring(2, 1))
                                ' A content digit other than 0 or 1 leaves Inhalt unchanged, and a
                                ' non-digit makes CInt throw.
                                Case 0
                                    .Inhalt = InhaltWaagenArtikel.Preis
                                Case 1
                                    .Inhalt = InhaltWaagenArtikel.Menge
                            End Select

                            'Gewichtung des Preises oder der Menge (5 Stellen nach Komma werden durch Gewichtung in Anteil umgewandelt)
                            '00 = 100.000,00        (10 x 0 = 1 x 100.000)
                            '01 = 10.000,00         (9 x 0
                            '02 = 1.000,00          (8 x 0
                            '03 = 100,00            (7 x 0
                            '04 = 10,00             (6 x 0
                            '05 = 1,00              (5 x 0
                            '06 = 0,10              (4 x 0
                            '07 = 0,01              (3 x 0
                            '08 = 0,001             (2 x 0
                            '09 = 0,0001            (1 x 0
                            '10 = 0,00001

                            .Gewichtung = strWaagenArtikelEinstellung.Substring(3, 1)
                        End With
                    Else
                        ' Without individual settings, every article copies the register-wide
                        ' length, content and weighting, and its own digits for these are ignored.
                        With WaagenArtikelInfo.EinstellungenWaagenArtikel
                            .WaagenArtikelVerwenden = True
                            .Individuell = False
                            .LaengeEAN = EinstellungenKassa.EinstellungenWaagenArtikel.LaengeEAN
                            .Inhalt = EinstellungenKassa.EinstellungenWaagenArtikel.Inhalt
                            .Gewichtung = EinstellungenKassa.EinstellungenWaagenArtikel.Gewichtung

                        End With
                    End If
                    ' Checked after both branches, so the last character sets Minus even when the
                    ' register-wide settings are used. Any other last character leaves Minus as it
                    ' was.
                    If Right(strWaagenArtikelEinstellung, 1) = "1" Then
                        WaagenArtikelInfo.EinstellungenWaagenArtikel.Minus = True
                    End If
                    WaagenArtikelListe.Add(WaagenArtikelInfo)
                Next

            End Using

            Return WaagenArtikelListe

        End Function

        ''' <summary>
        ''' Returns WertInteger from the first DiverseDaten row with Kennzeichen 86. If no such row
        ''' exists, it returns the default of 3.
        ''' </summary>
        Public Shared Function GetAnzahlLeerzeilenLaufkundschaft() As Integer

            Dim intAnzahlLeerzeilen As Integer = 3

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                Dim SQLString As String = "SELECT * FROM DiverseDaten WHERE Kennzeichen = 86"
                Dim tbl As DataTable = DB.GetData(SQLString)
                If tbl.Rows.Count > 0 Then
                    intAnzahlLeerzeilen = tbl.Rows.Item(0).Item("WertInteger")
                End If
            End Using

            Return intAnzahlLeerzeilen

        End Function

#Region "Zahlung analysieren"

        ''' <summary>
        ''' Works in two modes. For Barverkaeufe it reads forms joined with their Belegkreis and
        ''' address. These are either open delivery notes (FormularArt 2, Erledigt 0) of the given
        ''' customer in the branch store, or the day's forms of the given Belegkreis whose POSFlag
        ''' is 0 or NULL. Otherwise it reads the day's BewegungenKassa entries with Kennzeichen 4,
        ''' 5, 7 or 8, and also 6 unless the tablet portrait mode is set.
        ''' </summary>
        Public Shared Function GetPOSBelegInfo(Lieferscheine As Boolean, BelegkreisID As Integer, Kunde As IKundeSuchergebnis, TagesDatum As DateTime, BelegartInfo As BelegartInfo, EinstellungenKassa As IEinstellungenKassa) As IEnumerable(Of IPOSBelegInfo)

            Dim POSBelegInfoList As New List(Of IPOSBelegInfo)
            Dim decBetragGutscheine As Decimal


            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess

                ' Resolved from the Belegkreis on the open connection. Only the delivery-note
                ' filter uses it.
                Dim intFiliallagerID As Integer = GetFiliallagerID(DB, BelegkreisID)

                Dim SQL As New SQLStringBuilder
                If BelegartInfo = BelegartInfo.Barverkaeufe Then
                    SQL.AppendLine("SELECT F.ID, F.AdressenID, F.BelegkreisID, F.Brutto, B.KennzeichenBelegkreis, F.Jahr, F.Nummer, F.Datum, A.Name1, A.Vorname, A.PLZ, A.Ort, ")
                    ' Sums the payments of Art 94 for each form. The sum is NULL when there are
                    ' none, and it is later added to Brutto.
                    SQL.Append("(SELECT SUM(Betrag) FROM ZahlungenKassa WHERE ZahlungenKassa.FormulareID = F.ID AND ZahlungenKassa.Art = 94) AS BetragGutschein ")
                    SQL.AppendLine("FROM (Belegkreise AS B INNER JOIN Formulare AS F ON B.ID = F.BelegkreisID) INNER JOIN Adressen AS A ON F.AdressenID = A.ID")

                    If Lieferscheine = True Then
                        SQL.AppendLine(String.Format("WHERE F.Erledigt = 0 AND B.FormularArt = 2 AND F.AdressenID = {0} AND B.FiliallagerID = {1}",
                                                     Kunde.Nummer, intFiliallagerID))
                    Else
                        ' Datum is stored as an OLE Automation day number. CInt rounds, so only the
                        ' date of TagesDatum is taken; a time after noon would select the next day.
                        SQL.AppendLine(String.Format("WHERE F.BelegkreisID = {0} AND F.Datum = {1} AND (F.POSFlag = 0 OR F.POSFlag IS NULL)",
                                                     BelegkreisID,
                                                     CInt(TagesDatum.Date.ToOADate)))
                    End If

                    ' Sets the database order only; the returned sequence is sorted again by
                    ' BelegID.
                    SQL.AppendLine("ORDER BY F.Datum DESC, F.Nummer DESC")


                    Dim tbl As DataTable = DB.GetData(SQL.ToString)

                    For Each dr As DataRow In tbl.Rows

                        ' A NULL sum counts as 0. Example: Brutto 20.00 with 5.00 in Art 94
                        ' payments is listed as 25.00.
                        If Not IsDBNull(dr.Item("BetragGutschein")) Then
                            decBetragGutscheine = dr.Item("BetragGutschein")
                        Else
                            decBetragGutscheine = 0
                        End If
                        Dim KundeString As String = String.Empty
                        ' The customer text "Vorname Name1, PLZ Ort" is built only for an
                        ' AdressenID above 0. Otherwise it stays empty.
                        If CInt(dr.Item("AdressenID")) > 0 Then
                            KundeString = String.Format("{0} {1}, {2} {3}",
                                                        CStr(dr.Item("Vorname")),
                                                        CStr(dr.Item("Name1")),
                                                        CStr(dr.Item("PLZ")),
                                                        CStr(dr.Item("Ort")))
                        End If
                        ' The prefix KennzeichenBelegkreis is put before the number from
                        ' FormularnummerBilden. For example, prefix "R" with Jahr 123 and Nummer
                        ' 57 gives "R23-00057".
                        Dim strFormularnummer As String = String.Format("{0}{1}",
                                                      CStr(dr.Item("KennzeichenBelegkreis")),
                                                      FormularnummerBilden(dr.Item("Jahr"), CInt(dr.Item("Nummer"))))
                        POSBelegInfoList.Add(New POSBelegInfo(dr.Item("ID"),
                                                    strFormularnummer,
                                                    CDec(dr.Item("Brutto")) + decBetragGutscheine,
                                                    KundeString,
                                                    Date.FromOADate(dr.Item("Datum"))))
                    Next

                    ' Only for the day's receipts. Each receipt is looked up in DiverseDaten rows
                    ' with Kennzeichen 78, matching on either Kennzeichen2 or WertLong, with one
                    ' query per receipt. Only the first matching row is examined. If its
                    ' Kennzeichen2 equals the receipt ID, the receipt is itself the reversal;
                    ' otherwise the match came through WertLong, and the receipt has already been
                    ' reversed.
                    If Lieferscheine = False Then
                        For Each POSBelegInfo As IPOSBelegInfo In POSBelegInfoList
                            tbl = DB.GetData(String.Format("SELECT ID, Kennzeichen2 FROM DiverseDaten WHERE Kennzeichen = 78 AND (Kennzeichen2 = {0} OR WertLong = {0})",
                                                         POSBelegInfo.BelegID))
                            If tbl.Rows.Count > 0 Then
                                If CLng(tbl.Rows(0).Item("Kennzeichen2")) = POSBelegInfo.BelegID Then
                                    POSBelegInfo.IstStornoBeleg = True
                                Else
                                    POSBelegInfo.BereitsStorniert = True
                                End If
                            End If
                        Next

                    End If

                Else
                    SQL.AppendLine("SELECT ID, BelegkreisID, Betrag, Belegnummer, Datum, Kennzeichen, Text")
                    SQL.AppendLine("FROM BewegungenKassa")
                    SQL.AppendSearchCondition(String.Format("BelegkreisID = {0} AND Datum = {1}",
                                                            BelegkreisID,
                                                            CInt(TagesDatum.Date.ToOADate)))
                    ' The parenthesis opened here is closed by the Append(")") after the optional
                    ' Kennzeichen 6 term, so the alternatives form one group joined with AND to
                    ' the Belegkreis and date condition.
                    SQL.AppendSearchCondition("AND", "(Kennzeichen = 4")
                    SQL.AppendSearchCondition("OR", "Kennzeichen = 5")
                    SQL.AppendSearchCondition("OR", "Kennzeichen = 7")
                    SQL.AppendSearchCondition("OR", "Kennzeichen = 8")
                    If EinstellungenKassa.TabletModusHochformat = False Then
                        SQL.AppendSearchCondition("OR", "Kennzeichen = 6")
                    End If
                    SQL.Append(")")
                    SQL.AppendLine(" ORDER BY Datum DESC, Belegnummer DESC")


                    Dim tbl As DataTable = DB.GetData(SQL.ToString)

                    For Each dr As DataRow In tbl.Rows

                        ' The year comes from TagesDatum, since this query selects no year column
                        ' and every row lies on that day.
                        Dim strFormularnummer As String = String.Format("{0}",
                                                                      FormularnummerBilden(TagesDatum.Year, CInt(dr.Item("Belegnummer"))))
                        POSBelegInfoList.Add(New POSBelegInfo(dr.Item("ID"),
                                                                strFormularnummer,
                                                                dr.Item("Betrag"),
                                                                dr.Item("Text"),
                                                                Date.FromOADate(dr.Item("Datum")),
                                                                dr.Item("Kennzeichen")))
                    Next
                End If

            End Using

            ' The final order is by BelegID, descending, which overrides the ORDER BY of both
            ' queries. OrderByDescending is evaluated lazily over the filled list.
            Return POSBelegInfoList.OrderByDescending(Function(b) b.BelegID)

        End Function

        ''' <summary>
        ''' Builds "yy-nnnnn" from the last two digits of the year and the number padded to five
        ''' digits. For example, Jahr 123 with Nummer 57 gives "23-00057". A number above 99999
        ''' keeps all of its digits, so 123456 gives "23-123456".
        ''' </summary>
        Private Shared Function FormularnummerBilden(Jahr As Integer, Nummer As Long) As String

            Dim strRechnungsnummer As String = ""
            strRechnungsnummer = Right(Format(Jahr, ""), 2)
            strRechnungsnummer &= "-"
            strRechnungsnummer &= Format(Nummer, "00000")
            Return strRechnungsnummer
        End Function

#End Region

        ''' <summary>
        ''' Reads the FiliallagerID of a Belegkreis on the caller's open connection. An unknown ID
        ''' returns no row, so the access to the first row throws.
        ''' </summary>
        Private Shared Function GetFiliallagerID(DB As DatabaseConnection32, BelegkreisID As Integer) As Integer

            Dim tbl As DataTable = DB.GetData(String.Format("SELECT FiliallagerID FROM Belegkreise WHERE ID = {0}",
                                                            BelegkreisID))

            Return tbl.Rows(0).Item("FiliallagerID")


        End Function

    End Class
End Namespace

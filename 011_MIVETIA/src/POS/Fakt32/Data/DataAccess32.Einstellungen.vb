' Loads point-of-sale register settings and lookup data from the database, and writes one setting
' back. ReadEinstellungenKassa fills a caller-supplied IEinstellungenKassa in stages. It reads
' receipt-circle settings from EinstellungenKassa, then global settings from DiverseEinstellungen,
' then one per-station row from EinstellungenKassaPC, and finally field-service, price-list and
' shop settings. The station row is matched by a rule chosen from POSDeviceSettings, which the
' global stage sets. StoreOptionenAusgeklappt finds that same station row with the same rule and
' updates one flag inside a transaction. GetGeparktePositionen groups parked lines by receipt and
' formats them using option and tablet flags taken from the settings object.
Imports MIVETIA.POS.Touch
Imports System.Text
Imports System.ComponentModel.DataAnnotations
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports System.Security.AccessControl
Imports MIVETIA.POS.Fakt32.Data.Constants
Imports MIVETIA.POS.Fakt32.Data.Exceptions
Imports System.Collections.Generic

Namespace POS.Fakt32.Data
    Partial Public NotInheritable Class DataAccess32

        ''' <summary>
        ''' Returns parked positions keyed by BonID. Rows arrive sorted by BonID and then PosIndex
        ''' and are appended in that order, so each list keeps the PosIndex order. The connection
        ''' comes from the caller and is not disposed here.
        ''' </summary>
        Private Shared Function GetGeparktePositionen(DB As DatabaseConnection32, EinstellungenKassa As IEinstellungenKassa) As Dictionary(Of Long, List(Of IGeparktePosition))
            Dim ret As New Dictionary(Of Long, List(Of IGeparktePosition))
            Dim SQL As New SQLStringBuilder
            SQL.AppendLine("SELECT P.ID, P.BonID, P.Menge, P.Text, P.TextOptionen, P.ArtikelID, P.RabattBetrag, A.Nummer, A.Artikelgruppe, A.Untergruppe ")
            ' The LEFT JOIN keeps parked lines that have no matching article row, so the article
            ' columns may be empty for them.
            SQL.AppendLine("FROM POSGeparktePositionen AS P LEFT JOIN Artikelstamm AS A ON P.ArtikelID = A.ID ")
            SQL.AppendLine("ORDER BY P.BonID, P.PosIndex")
            Dim DT As DataTable = DB.GetData(SQL.ToString)
            For Each DR As DataRow In DT.Rows
                Dim ArtikelNummer As New StringBuilder(30)
                ' An article number is built only for a positive ArtikelID, in the form
                ' Artikelgruppe/Untergruppe/Nummer, and the subgroup segment is dropped when it is
                ' empty. For example, group "10", subgroup "" and number "5" give "10/5", while
                ' subgroup "2" gives "10/2/5". For zero or negative IDs the number stays an empty
                ' string.
                If CLng(DR("ArtikelID")) > 0 Then
                    ArtikelNummer.Append(CStr(DR("Artikelgruppe")))
                    ArtikelNummer.Append("/")
                    If Not String.IsNullOrEmpty(CStr(DR("Untergruppe"))) Then
                        ArtikelNummer.Append(CStr(DR("Untergruppe")))
                        ArtikelNummer.Append("/")
                    End If
                    ArtikelNummer.Append(CStr(DR("Nummer")))
                End If
                Dim PositionsText As String = CStr(DR("Text"))
                ' Option text is appended only when options are enabled for this station and the
                ' line has some. For example, "Pizza" with options "extra cheese" becomes "Pizza",
                ' CRLF, "extra cheese".
                If EinstellungenKassa.Optionen.Verwenden Then
                    Dim TextOptionen As String = CStr(DR("TextOptionen"))
                    If Not String.IsNullOrEmpty(TextOptionen) Then
                        PositionsText = String.Format("{0}{1}{2}", PositionsText, vbCrLf, TextOptionen)
                    End If
                End If
                ' The last argument is the negation of portrait tablet mode, evaluated once per
                ' position from the current settings.
                Dim p As New GeparktePosition(CLng(DR("ID")), CDec(DR("Menge")), ArtikelNummer.ToString, PositionsText, CDec(DR("RabattBetrag")), Not EinstellungenKassa.TabletModusHochformat)
                Dim BonID As Long = CLng(DR("BonID"))
                Dim Liste As List(Of IGeparktePosition) = Nothing
                ' The first row seen for a BonID creates and registers its list, and later rows
                ' for that receipt add to the same list.
                If ret.ContainsKey(BonID) Then
                    Liste = ret(BonID)
                Else
                    Liste = New List(Of IGeparktePosition)
                    ret.Add(BonID, Liste)
                End If
                Liste.Add(p)
            Next
            Return ret
        End Function


        ''' <summary>
        ''' Returns only payment types whose Inactive flag is 0, ordered by Logo and then
        ''' Bezeichnung. The integer Logo value is cast directly to ZahlungsmittelType. The method
        ''' opens and disposes its own connection and returns an empty list when no rows match.
        ''' </summary>
        Public Shared Function GetZahlungsmittel() As IEnumerable(Of IZahlungsmittel)
            Dim ret As New List(Of IZahlungsmittel)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Dim DT As DataTable = DB.GetData("SELECT * FROM BankomatKreditkarten WHERE Inaktiv = 0 ORDER BY Logo, Bezeichnung")
                For Each DR As DataRow In DT.Rows
                    ret.Add(New Zahlungsmittel(CType(CInt(DR("Logo")), ZahlungsmittelType), CStr(DR("Bezeichnung"))))
                Next
            End Using
            Return ret
        End Function

        ''' <summary>
        ''' Stores whether the touch options panel is expanded, on the station row that
        ''' ReadEinstellungenKassa reads. The filter uses Einstellungen.FiliallagerID and
        ''' POSDeviceSettings, so both must already have been loaded.
        ''' </summary>
        Public Shared Sub StoreOptionenAusgeklappt(Value As Boolean, Einstellungen As IEinstellungenKassa, BelegkreisID As Integer, PCName As String, UserName As String, BenutzerID As Integer)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction
                    Dim SQL As New SQLStringBuilder
                    SQL.AppendLine("SELECT ID, TouchOptionenAusgeklappt, FlagSettings, PCName, FiliallagerID, BenutzerID, BenutzerName FROM EinstellungenKassaPC")
                    SQL.AppendSearchCondition(String.Format("FiliallagerID = {0}", Einstellungen.FiliallagerID))
                    SQL.AppendSearchCondition(String.Format("FlagSettings = {0}", Einstellungen.POSDeviceSettings))
                    ' POSDeviceSettings selects the station key: 0 uses the PC name, 1 the user
                    ' name, 2 the user ID and 3 the receipt circle. Any other value adds no
                    ' further filter. For the two name cases, the LIKE operand built by
                    ' GetTextCondition is upper-cased.
                    Select Case Einstellungen.POSDeviceSettings
                        Case 0
                            SQL.AppendSearchCondition(String.Format("PCName LIKE {0}", UCase(SQLStringBuilder.GetTextCondition(PCName, False, False, True))))
                        Case 1
                            SQL.AppendSearchCondition(String.Format("BenutzerName LIKE {0}", UCase(SQLStringBuilder.GetTextCondition(UserName, False, False, True))))
                        Case 2
                            SQL.AppendSearchCondition(String.Format("BenutzerID = {0}", BenutzerID))
                        Case 3
                            SQL.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
                    End Select
                    Dim DT As DataTable = DB.GetDataTableEinstellungenKassaPC(SQL.ToString, Transaction)
                    ' If more than one row matches, the method throws before anything is changed.
                    ' If no row matches, it returns. In both cases the Using block disposes the
                    ' transaction without committing it.
                    If DT.Rows.Count > 1 Then Throw New InvalidOperationException("Es wurden mehrere Ergebnisse gefunden")
                    If DT.Rows.Count = 0 Then Return
                    ' The flag is written as 1 or 0, which matches the "= 1" test
                    ' ReadEinstellungenKassa applies to TouchOptionenAusgeklappt.
                    DT.Rows(0)("TouchOptionenAusgeklappt") = IIf(Value, 1, 0)
                    DB.UpdateData(DT, Transaction)
                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Fills Einstellungen in place; each stage changes fields only when its source row exists,
        ''' so with a missing row the earlier values remain. The order of stages matters.
        ''' FiliallagerID and POSDeviceSettings must be set before the station query, and
        ''' receipt-circle decimal places are read before the global fallback. The receipt-circle
        ''' price list is applied after the address and branch price lists.
        ''' </summary>
        Public Shared Sub ReadEinstellungenKassa(Einstellungen As IEinstellungenKassa, BelegkreisID As Integer, PCName As String, UserName As String, BenutzerID As Integer, Datum As Date)
            ' Price settings are cleared before reading, so they are rebuilt from this call's data
            ' rather than a previous call's.
            Einstellungen.EinstellungenPreise.Clear()
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Dim SQL As New SQLStringBuilder
                Einstellungen.BelegkreisID = BelegkreisID
                ' FiliallagerID is derived from the receipt circle. The station lookup and the
                ' branch price-list lookup below both depend on it.
                Einstellungen.FiliallagerID = GetFiliallagerID(DB, BelegkreisID)
                Dim VKPreislisteID As Integer = 0
                Dim DT As DataTable = DB.GetData(String.Format("SELECT KontoKorrigierbar, FixesWechselgeld, AnzahlKommaMenge, AnzahlKommaPreis, RundenPreis, 
                           RundenBetrag, PreiskorrekturErlaubt, RabattErlaubt, GesamtrabattMöglich, Deckungsbeitrag, Lagerstand, TagesendeStunde, VKPreislisteID, Artikelsuche 
                           FROM EinstellungenKassa WHERE BelegkreisID = {0}", BelegkreisID))
                If DT.Rows.Count > 0 Then
                    Dim DR As DataRow = DT.Rows(0)
                    Einstellungen.PositionsRabattErlaubt = CBool(DR("RabattErlaubt"))
                    Einstellungen.GesamtRabattErlaubt = CBool(DR("GesamtrabattMöglich"))
                    Einstellungen.EinstellungenPreise.PreiskorrekturErlaubt = CBool(DR("PreiskorrekturErlaubt"))
                    Einstellungen.LagerstandEinblenden = CBool(DR("Lagerstand"))
                    Einstellungen.DBAnzeigen = CBool(DR("Deckungsbeitrag"))
                    Einstellungen.TagesendeStunde = CInt(DR("TagesendeStunde"))
                    ' For the extended module, the receipt circle's VKPreislisteID is only kept in
                    ' a local variable here. It is applied after the address and branch price
                    ' lists, so it can override them.
                    If Einstellungen.FaktModul.ErweitertesModul Then
                        VKPreislisteID = CInt(DR("VKPreislisteID"))
                    End If
                    Einstellungen.FixesWechselgeld = CBool(DR("FixesWechselgeld"))
                    Einstellungen.ErloesekontoKorrigierbar = CBool(DR("KontoKorrigierbar"))
                    Einstellungen.Artikelsuche = CInt(DR("Artikelsuche"))
                    ' Rounding codes map as follows: -1 means none, 0 means whole euro and 1 means
                    ' ten cents. Any other code leaves the previous value unchanged. The same
                    ' mapping is used for RundenBetrag below.
                    Dim RundenPreis As Integer = CInt(DR("RundenPreis"))
                    Select Case RundenPreis
                        Case -1
                            Einstellungen.EinstellungenPreise.RundenPreis = MIVETIA.POS.Touch.RundenWert.None
                        Case 0
                            Einstellungen.EinstellungenPreise.RundenPreis = MIVETIA.POS.Touch.RundenWert.Ganze_Euro
                        Case 1
                            Einstellungen.EinstellungenPreise.RundenPreis = MIVETIA.POS.Touch.RundenWert.Cent_10
                    End Select
                    Dim rundenBetrag As Integer = CInt(DR("RundenBetrag"))
                    Select Case rundenBetrag
                        Case -1
                            Einstellungen.RundenBetrag = MIVETIA.POS.Touch.RundenWert.None
                        Case 0
                            Einstellungen.RundenBetrag = MIVETIA.POS.Touch.RundenWert.Ganze_Euro
                        Case 1
                            Einstellungen.RundenBetrag = MIVETIA.POS.Touch.RundenWert.Cent_10
                    End Select
                    ' These decimal counts may be -1. In that case the global stage replaces them
                    ' with the DiverseEinstellungen values.
                    Einstellungen.AnzahlKommaMenge = CInt(DR("AnzahlKommaMenge"))
                    Einstellungen.AnzahlKommaPreis = CInt(DR("AnzahlKommaPreis"))
                End If

                DT = DB.GetData("SELECT POSTischabrechnung, AnzahlKommaMenge, AnzahlKommaPreis, BruttoJaNein, StammkundenKarte, KassaGutscheine, 
                        KassaWertGutscheine, WaagenArtikel, Fremdpreislisten, Standardkonto, Kassabuch, POSDeviceSettings, POSTrainingsbuchungen, POSGutschriften, 
                        POSKartenzahlungen, POSEigenverbrauch FROM DiverseEinstellungen")
                If DT.Rows.Count > 0 Then
                    Dim DR As DataRow = DT.Rows(0)
                    With Einstellungen
                        ' Several flags here are tested with "= 1" rather than CBool, so a stored
                        ' value of 2 counts as False for them.
                        .TischeVerwenden = (CInt(DR("POSTischabrechnung")) = 1)
                        .EinstellungenPreise.BruttoJaNein = CBool(DR("BruttoJaNein"))
                        .EinstellungenPreise.FremdpreislistenVerwenden = (CInt(DR("Fremdpreislisten")) = 1)
                        .KassaGutscheine = CInt(DR("KassaGutscheine"))
                        .KassaWertGutscheine = CInt(DR("KassaWertGutscheine"))
                        .KassabuchVerwenden = CBool(DR("Kassabuch"))
                        ' This value decides how the EinstellungenKassaPC row is matched further
                        ' down.
                        .POSDeviceSettings = CInt(DR("POSDeviceSettings"))
                        .Trainingsbuchungen = CBool(DR("POSTrainingsbuchungen"))
                        .GutschriftenVerwenden = CBool(DR("POSGutschriften"))
                        .KartenzahlungenVerwenden = CBool(DR("POSKartenzahlungen"))
                        Dim StammkundenKarte As Integer = CInt(DR("StammkundenKarte"))
                        Select Case StammkundenKarte
                            Case 0
                                .StammkundenKarte = MIVETIA.POS.Touch.StammkundenKarte.None
                            Case 1
                                .StammkundenKarte = MIVETIA.POS.Touch.StammkundenKarte.EAN13
                            Case 2
                                .StammkundenKarte = MIVETIA.POS.Touch.StammkundenKarte.Sonstiger_Stichcode
                        End Select
                        ' POSEigenverbrauch combines two flags. 1 enables own consumption only, 2
                        ' advertising costs only, 3 both, and 0 or other values neither.
                        Dim Eigenverbrauch As Integer = CInt(DR("POSEigenverbrauch"))
                        .Eigenverbrauch = (Eigenverbrauch = 1) Or (Eigenverbrauch = 3)
                        .Werbungskosten = (Eigenverbrauch = 2) Or (Eigenverbrauch = 3)
                        ' Only decimal counts still at -1 take the global value. If
                        ' EinstellungenKassa had no row, the values already on Einstellungen are
                        ' the ones tested.
                        If .AnzahlKommaMenge = -1 Then .AnzahlKommaMenge = CInt(DR("AnzahlKommaMenge"))
                        If .AnzahlKommaPreis = -1 Then .AnzahlKommaPreis = CInt(DR("AnzahlKommaPreis"))
                    End With
                    Dim WaagenArtikel As String = CStr(DR("WaagenArtikel"))
                    ' Scale articles are enabled only for a four-character code. A leading "2"
                    ' marks the individual layout. Otherwise characters two to four give the EAN
                    ' length, the content (0 price, 1 quantity) and the weighting. For example,
                    ' "1512" gives LaengeEAN 5, Inhalt Menge and Gewichtung 2, and a non-digit in
                    ' those positions makes CInt throw.
                    If WaagenArtikel.Length = 4 Then
                        With Einstellungen.EinstellungenWaagenArtikel
                            .WaagenArtikelVerwenden = True
                            If Left(WaagenArtikel, 1) = "2" Then
                                .Individuell = True
                            Else
                                .LaengeEAN = CInt(WaagenArtikel.Substring(1, 1))
                                Dim Inhalt As Integer = CInt(WaagenArtikel.Substring(2, 1))
                                Select Case Inhalt
                                    Case 0
                                        .Inhalt = InhaltWaagenArtikel.Preis
                                    Case 1
                                        .Inhalt = InhaltWaagenArtikel.Menge
                                End Select
                                .Gewichtung = CInt(WaagenArtikel.Substring(3, 1))
                            End If
                        End With
                    End If

                    ' The default account is proposed only for a positive ID whose GültigBis is 0
                    ' or not earlier than Datum. GültigBis holds an OLE Automation date, and 0 is
                    ' treated as no expiry.
                    Dim Standardkonto As Integer = CInt(DR("Standardkonto"))
                    If Standardkonto > 0 Then
                        DT = DB.GetData(String.Format("SELECT * FROM BezeichnungErlösekonten WHERE ID = {0}", Standardkonto))
                        If DT.Rows.Count > 0 Then
                            Dim row As DataRow = DT.Rows(0)
                            Dim GültigBis As Double = CDbl(row("GültigBis"))
                            Dim GültigBisOK As Boolean = True
                            If GültigBis <> 0 AndAlso (Date.FromOADate(GültigBis) < Datum) Then
                                GültigBisOK = False
                            End If
                            If GültigBisOK Then
                                Einstellungen.KontoVorschlag = New KontoAuswahlItem(CLng(row("ID")), CStr(row("Bezeichnung")), CDec(row("MWSt")), CInt(row("ID")))
                            End If
                        End If
                    End If
                End If

                ' This query reads the station-specific touch, printer and waiter-key settings,
                ' and only the first matching row is used.
                SQL.AppendLine("SELECT TouchFotosAnzeigen, FlagSettings, TouchButtonSize, TouchFarbenVerwenden, TouchPreiseAnzeigen, TouchSchnellabschluss, 
                              TouchTabletModus, PCName, FiliallagerID, BenutzerID, BenutzerName, TouchSchnellparken, KellnerschluesselPort, KellnerschluesselSettings, 
                              KellnerschluesselArtAnschluss, Mehrzeilig, Druckername, BreiteGesamt, TouchOptionenVerwenden, TouchOptionenAmBonNichtDrucken, 
                              TouchOptionenOhnePreisUebernehmen, TouchOptionenAusgeklappt 
                              FROM EinstellungenKassaPC")
                SQL.AppendSearchCondition(String.Format("FiliallagerID = {0}", Einstellungen.FiliallagerID))
                SQL.AppendSearchCondition(String.Format("FlagSettings = {0}", Einstellungen.POSDeviceSettings))
                ' This selection is the same as in StoreOptionenAusgeklappt. If the two differ,
                ' the stored expand flag would be written to a different row than the one read
                ' here.
                Select Case Einstellungen.POSDeviceSettings
                    Case 0
                        SQL.AppendSearchCondition(String.Format("PCName LIKE {0}", UCase(SQLStringBuilder.GetTextCondition(PCName, False, False, True))))
                    Case 1
                        SQL.AppendSearchCondition(String.Format("BenutzerName LIKE {0}", UCase(SQLStringBuilder.GetTextCondition(UserName, False, False, True))))
                    Case 2
                        SQL.AppendSearchCondition(String.Format("BenutzerID = {0}", BenutzerID))
                    Case 3
                        SQL.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
                End Select
                DT = DB.GetData(SQL.ToString)
                If DT.Rows.Count > 0 Then
                    Dim DR As DataRow = DT.Rows(0)
                    Dim ButtonSize As Integer = CInt(DR("TouchButtonSize"))
                    ' Button sizes 1 to 3 map to small, medium and large. Other values leave
                    ' ButtonSize unchanged.
                    Select Case ButtonSize
                        Case 1
                            Einstellungen.ButtonSize = MIVETIA.POS.Touch.ButtonSizeType.Small
                        Case 2
                            Einstellungen.ButtonSize = MIVETIA.POS.Touch.ButtonSizeType.Medium
                        Case 3
                            Einstellungen.ButtonSize = MIVETIA.POS.Touch.ButtonSizeType.Large
                    End Select
                    Einstellungen.FotosVerwenden = (CInt(DR("TouchFotosAnzeigen")) = 1)
                    Einstellungen.FarbenVerwenden = (CInt(DR("TouchFarbenVerwenden")) = 1)
                    Einstellungen.PreiseAnzeigen = (CInt(DR("TouchPreiseAnzeigen")) = 1)
                    ' These three flags are tested with "> 0", so any positive value enables them.
                    ' The neighbouring flags require exactly 1.
                    Einstellungen.SchnellAbschluss = (CInt(DR("TouchSchnellabschluss")) > 0)
                    Einstellungen.TabletModusHochformat = (CInt(DR("TouchTabletModus")) > 0)
                    Einstellungen.TouchSchnellparken = (CInt(DR("TouchSchnellparken")) > 0)

                    Einstellungen.TextMehrzeilig = (CInt(DR("Mehrzeilig")) = 1)
                    With Einstellungen.Optionen
                        .Verwenden = (CInt(DR("TouchOptionenVerwenden")) = 1)
                        .AmBonNichtDrucken = (CInt(DR("TouchOptionenAmBonNichtDrucken")) = 1)
                        .OhnePreisUebernehmen = (CInt(DR("TouchOptionenOhnePreisUebernehmen")) = 1)
                        .Ausgeklappt = (CInt(DR("TouchOptionenAusgeklappt")) = 1)
                    End With

                    With Einstellungen.EinstellungenDrucker
                        .Druckername = CStr(DR("Druckername"))
                        .BreiteGesamt = CLng(DR("BreiteGesamt"))
                    End With

                    ' A positive port enables the waiter key. KellnerschluesselSettings is split
                    ' on commas as baud, parity, data bits and stop bits. For example,
                    ' "9600,N,8,1" gives 9600 baud, no parity, 8 data bits and one stop bit.
                    Dim KellnerschluesselPort As Integer = CInt(DR("KellnerschluesselPort"))
                    Einstellungen.KellnerSchluesselVerwenden = (KellnerschluesselPort > 0)
                    If KellnerschluesselPort > 0 Then
                        Dim ArtAnschluss As Integer = CInt(DR("KellnerschluesselArtAnschluss"))
                        Select Case ArtAnschluss
                            Case 0
                                Einstellungen.EinstellungenKellnerSchluessel.AnwendungsArt = MIVETIA.POS.Touch.LoginKeyAnwendungsArt.Temporaer
                            Case 1
                                Einstellungen.EinstellungenKellnerSchluessel.AnwendungsArt = MIVETIA.POS.Touch.LoginKeyAnwendungsArt.Dauerhaft
                        End Select
                        Dim settings() As String = CStr(DR("KellnerschluesselSettings")).Split(CType(",", Char))
                        With Einstellungen.EinstellungenKellnerSchluessel.COMEinstellungen
                            .ComPort = KellnerschluesselPort
                            .BaudRate = CInt(settings(0))
                            Select Case settings(1).ToString.ToUpper
                                Case "E" : .Parity = IO.Ports.Parity.Even
                                Case "M" : .Parity = IO.Ports.Parity.Mark
                                Case "N" : .Parity = IO.Ports.Parity.None
                                Case "O" : .Parity = IO.Ports.Parity.Odd
                                Case "S" : .Parity = IO.Ports.Parity.Space
                                ' An unknown parity letter throws here. That ends the whole read,
                                ' and the settings assigned so far stay on Einstellungen.
                                Case Else : Throw New NotSupportedException($"Parity {settings(1).ToString.ToUpper} not supported")
                            End Select
                            .DataBits = CInt(settings(2))
                            ' The stop-bits field is compared as a number, so 1, 1.5 and 2 are
                            ' accepted. Any other value throws like an unknown parity.
                            Select Case CSng(settings(3))
                                Case 1.0F : .StopBits = IO.Ports.StopBits.One
                                Case 1.5F : .StopBits = IO.Ports.StopBits.OnePointFive
                                Case 2.0F : .StopBits = IO.Ports.StopBits.Two
                                Case Else : Throw New NotSupportedException($"StopBits {settings(3)} not supported")
                            End Select
                        End With
                    End If
                End If

                'Außendienst
                Einstellungen.ADMOfflineModus = False
                Einstellungen.ADMOnlineModus = False
                Einstellungen.AußendienstMitarbeiterID = 0
                ' Both mode flags and the employee ID are reset just above, so a missing row or
                ' another Verwenden value leaves field service off. Verwenden 2 selects offline
                ' mode with an employee ID, and 1 selects online mode.
                DT = DB.GetData("SELECT Verwenden, MitarbeiterID FROM EinstellungenAußendienst")
                If DT.Rows.Count > 0 Then
                    Dim DR As DataRow = DT.Rows(0)
                    If CInt(DR("Verwenden")) = 2 Then
                        Einstellungen.ADMOfflineModus = True
                        Einstellungen.AußendienstMitarbeiterID = CInt(DR("MitarbeiterID"))
                    ElseIf CInt(DR("Verwenden")) = 1 Then
                        Einstellungen.ADMOnlineModus = True
                    End If
                End If
                ' Field service counts as in use when either mode is set.
                Einstellungen.ADMInVerwendung = (Einstellungen.ADMOfflineModus Or Einstellungen.ADMOnlineModus)

                'VKPreislisteID
                If Einstellungen.FaktModul.ErweitertesModul Then
                    ' The price list is resolved in three steps. The address with ID -1 supplies
                    ' the first value. A branch entry in DiverseDaten replaces it when more than
                    ' one active branch exists. The receipt-circle value from above applies last:
                    ' -1 forces 0, a positive value replaces, and 0 keeps the earlier result. For
                    ' example, address 3, branch 5 and receipt circle 0 give 5, while receipt
                    ' circle -1 gives 0.
                    DT = DB.GetData("SELECT VKPreislisteID FROM Adressen WHERE ID = -1")
                    If DT.Rows.Count > 0 Then
                        Dim row As DataRow = DT.Rows(0)
                        Einstellungen.EinstellungenPreise.VKPreislisteID = CInt(row("VKPreislisteID"))
                    End If
                    DT = DB.GetData("SELECT ID FROM Filiallager WHERE Inaktiv = 0")
                    ' The branch-specific lookup runs only when more than one Filiallager row is
                    ' active. With a single active branch, the address value stands.
                    If DT.Rows.Count > 1 Then
                        DT = DB.GetData(String.Format("SELECT * FROM DiverseDaten WHERE Kennzeichen = 59 AND Kennzeichen2 = {0}", Einstellungen.FiliallagerID))
                        If DT.Rows.Count > 0 Then
                            Dim row As DataRow = DT.Rows(0)
                            Einstellungen.EinstellungenPreise.VKPreislisteID = CInt(row("WertLong"))
                        End If

                    End If
                    Select Case VKPreislisteID
                        Case -1
                            Einstellungen.EinstellungenPreise.VKPreislisteID = 0
                        Case Is > 0
                            Einstellungen.EinstellungenPreise.VKPreislisteID = VKPreislisteID
                    End Select
                    ' Price-list details are read only for a non-zero list. Basisspalte codes 1 to
                    ' 3 map to purchase, valuation and standard sales price, and other codes leave
                    ' Basisspalte unchanged.
                    If Einstellungen.EinstellungenPreise.VKPreislisteID <> 0 Then
                        DT = DB.GetData(String.Format("SELECT Basisspalte, ProzentVeränderung, ProzentGruppen, StandardpreisVerwenden 
                                                         FROM BezeichnungPreislisten WHERE ID = {0}", Einstellungen.EinstellungenPreise.VKPreislisteID))
                        If DT.Rows.Count > 0 Then
                            Dim row As DataRow = DT.Rows(0)
                            With Einstellungen
                                Select Case CInt(row("Basisspalte"))
                                    Case 1 : Einstellungen.EinstellungenPreise.Basisspalte = PreisBasisSpalte.Einkaufspreis
                                    Case 2 : Einstellungen.EinstellungenPreise.Basisspalte = PreisBasisSpalte.Bewetrungspreis
                                    Case 3 : Einstellungen.EinstellungenPreise.Basisspalte = PreisBasisSpalte.StandardVerkaufspreis
                                End Select
                                .EinstellungenPreise.ProzentVeraenderung = CDec(row("ProzentVeränderung"))
                                .EinstellungenPreise.StandardpreisVerwenden = (CInt(row("StandardpreisVerwenden")) = 1)
                                Dim ProzentGruppen As String = CStr(row("ProzentGruppen"))
                                ' Percentage groups are passed to SetEinstellungenProzentgruppen
                                ' only when the stored text is non-empty.
                                If Not String.IsNullOrEmpty(ProzentGruppen) Then
                                    SetEinstellungenProzentgruppen(Einstellungen, ProzentGruppen)
                                End If
                            End With
                        End If
                    End If
                End If

                'Shop
                DT = DB.GetData("SELECT ShopVerwenden FROM EinstellungenShop")
                ' ShopVerwenden changes only when EinstellungenShop has a row, and only a stored 1
                ' enables it.
                If DT.Rows.Count > 0 Then
                    Dim DR As DataRow = DT.Rows(0)
                    Einstellungen.ShopVerwenden = (CInt(DR("ShopVerwenden")) = 1)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Opens and disposes its own connection and returns True when at least one matching row
        ''' exists. Several matching rows also give True.
        ''' </summary>
        Public Shared Function GetTagBereitsAbgeschlossen(KassaDatum As Date, BelegkreisID As Integer) As Boolean
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                ' A non-cancelled movement with Kennzeichen 9 for this receipt circle and day
                ' marks the day as closed. Datum holds the OLE Automation day as a whole number,
                ' so the date of KassaDatum is converted with CLng.
                Dim DT As DataTable = DB.GetData(String.Format("SELECT ID FROM BewegungenKassa WHERE Kennzeichen = 9 AND FlagStorno = 0 AND BelegkreisID = {0} AND Datum = {1}", BelegkreisID, CLng(KassaDatum.Date.ToOADate)))
                If DT.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Function

    End Class

End Namespace

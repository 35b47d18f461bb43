' Data access for a point-of-sale till: works out the day's expected cash balance for one receipt
' series, and loads, saves and deletes the touch-screen navigation buttons along with the tills
' and branch stores they are assigned to. GetKassastand starts from the float returned by
' GetWechselgeld and adds or subtracts day totals from several tables over a single connection.
' The button methods turn rows of POSNavButtons and POSNavButtonsKassen into item objects. The
' save and delete paths run inside one transaction and call GeloeschteDSMerken for every row they
' remove.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Forms

Imports MIVETIA.POS.Touch

Namespace POS.Fakt32.Data
Partial Public NotInheritable Class DataAccess32

#Region "Kassabuch"

    ''' <summary>
    ''' Returns the opening float for one receipt series on one day. It first uses the Betrag of the
    ''' first BewegungenKassa row with Kennzeichen 3 for that day. If there is no such row, or its
    ''' amount is zero or NULL, and the cash book is enabled, it falls back to the Saldo of the
    ''' latest KBKassastand entry before that day. Otherwise it returns 0.
    ''' </summary>
    Private Shared Function GetWechselgeld(ByVal EinstellungenKassa As IEinstellungenKassa, _
                                           ByVal KassaDatum As Date, _
                                           ByVal BelegkreisID As Integer, _
                                           ByVal ObjDB As DatabaseConnection32) As Decimal

        ' A non-positive series ID returns 0 without any query, so callers get a neutral float
        ' rather than a lookup failure.
        If BelegkreisID <= 0 Then Return 0
        Dim Wechselgeld As Decimal = 0

        ' BewegungenKassa stores Datum as a whole OLE Automation day number. Taking .Date first
        ' drops the time of day, so every time on the same calendar day maps to the same integer.
        Dim KassaDatumDecimal As Integer = CInt(KassaDatum.Date.ToOADate)

        Dim SQLString As New SQLStringBuilder
        SQLString.AppendLine("SELECT * FROM BewegungenKassa")
        SQLString.AppendSearchCondition("Kennzeichen = 3")
        SQLString.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
        SQLString.AppendSearchCondition(String.Format("Datum = {0}", KassaDatumDecimal))

        Dim DTWechselgeld As DataTable = ObjDB.GetData(SQLString.ToString)
        ' Only the first matching row is read. If several Kennzeichen 3 rows exist for the day,
        ' the others are ignored.
        If DTWechselgeld.Rows.Count > 0 Then
            With DTWechselgeld.Rows(0)
                If Not IsDBNull(.Item("Betrag")) Then
                    Wechselgeld = CDec(.Item("Betrag"))
                End If
            End With
        End If
        ' A stored float of exactly zero counts the same as no entry, so the KBKassastand fallback
        ' below is still tried.
        If Wechselgeld <> 0 Then
            Return Wechselgeld
        End If
        If EinstellungenKassa.KassabuchVerwenden Then
            'Einstellung Wechselgeld wird täglich neu festgelegt - Wechelgeld ist größer gleich Neuwert
            SQLString.Clear()
            SQLString.AppendLine("SELECT TOP 1 Saldo FROM KBKassastand")
            SQLString.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
            ' KBKassastand uses a different date encoding from BewegungenKassa: a yyyyMMdd number.
            ' The strict "<" together with ORDER BY Datum DESC picks the most recent balance
            ' before the till day and never the day itself.
            SQLString.AppendSearchCondition(String.Format("Datum < {0}", CLng(Format(KassaDatum, "yyyyMMdd"))))
            SQLString.AppendLine(" ORDER BY Datum DESC")
            DTWechselgeld = ObjDB.GetData(SQLString.ToString)
            If DTWechselgeld.Rows.Count > 0 Then
                With DTWechselgeld.Rows(0)
                    If Not IsDBNull(.Item("Saldo")) Then
                        Wechselgeld = CDec(.Item("Saldo"))
                    End If
                End With
            End If
        End If
        Return Wechselgeld
    End Function

    ''' <summary>
    ''' Computes the expected cash in the drawer at the end of the day: the float, plus cash sales
    ''' and income, minus credit, voucher, card and expense amounts. Example: float 100, sales 500,
    ''' income 50, Kredit 10, Guthaben 5, card payments on movements 200, expenses 30, and no return
    ''' or invoice-card amounts gives 100+500+50-10-5-200-30 = 405. Every query reuses the one
    ''' connection opened here, which is also passed to GetWechselgeld.
    ''' </summary>
    Public Shared Function GetKassastand(ByVal EinstellungenKassa As IEinstellungenKassa, _
                                           ByVal KassaDatum As Date, _
                                           ByVal BelegkreisID As Integer) As Decimal

        Dim KassaDatumDecimal As Integer = CInt(KassaDatum.Date.ToOADate)

        Dim SQLString As New SQLStringBuilder

        Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            ' The running total starts at the float. Each section below adds or subtracts one
            ' aggregate, and a NULL SUM (no rows) leaves the total unchanged.
            Dim KassaStand As Decimal = GetWechselgeld(EinstellungenKassa, KassaDatum, BelegkreisID, DB)

            'Seite 2 Button Verkaufsumsätze
            SQLString.Clear()
            SQLString.AppendLine("SELECT SUM(Brutto) AS SummeBrutto FROM Formulare")
            SQLString.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
            SQLString.AppendSearchCondition(String.Format("Datum = {0}", KassaDatumDecimal))
            ' Forms with a non-zero POSFlag are left out of the sales sum. Rows where POSFlag is
            ' NULL count the same as 0.
            SQLString.AppendSearchCondition("(Formulare.POSFlag = 0 Or Formulare.POSFlag Is NULL)")

            Dim DTBeleg As DataTable = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeBrutto")) Then
                        KassaStand += CDec(.Item("SummeBrutto"))
                    End If
                End With
            End If
            'Umsätze einlesen
            SQLString.Clear()
            SQLString.AppendLine("SELECT SUM(Kredit) AS SummeKredit, SUM(Guthaben) AS SummeGuthaben, SUM(Betrag) AS SummeEinnahmen FROM BewegungenKassa")
            ' A single query sums the income, credit and voucher columns over Kennzeichen 2, 5, 6
            ' and 8. Betrag raises the balance, while Kredit and Guthaben lower it.
            SQLString.AppendSearchCondition("(Kennzeichen = 2 OR Kennzeichen = 5 OR Kennzeichen = 6 OR Kennzeichen = 8)")
            SQLString.AppendSearchCondition(String.Format("Datum = {0}", KassaDatumDecimal))
            SQLString.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))
            DTBeleg = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeEinnahmen")) Then
                        KassaStand += CDec(.Item("SummeEinnahmen"))
                    End If
                    If Not IsDBNull(.Item("SummeKredit")) Then
                        KassaStand -= CDec(.Item("SummeKredit"))
                    End If
                    If Not IsDBNull(.Item("SummeGuthaben")) Then
                        KassaStand -= CDec(.Item("SummeGuthaben"))
                    End If
                End With
            End If
            SQLString.Clear()
            'Kartenzahlungen aus Umsätze raus rechnen
            SQLString.AppendLine("SELECT SUM(ZahlungenKassa.Betrag) AS SummeKartenzahlungen FROM BewegungenKassa INNER JOIN ZahlungenKassa ON BewegungenKassa.ID = ZahlungenKassa.BewegungenKassaID")
            ' Payments tied to Kennzeichen 2 and 6 movements are subtracted. Those payments did
            ' not reach the drawer as cash, yet their amounts were counted in the income sum
            ' above.
            SQLString.AppendSearchCondition("(BewegungenKassa.Kennzeichen = 2 OR BewegungenKassa.Kennzeichen = 6)")
            SQLString.AppendSearchCondition(String.Format("BewegungenKassa.Datum = {0}", KassaDatumDecimal))
            SQLString.AppendSearchCondition(String.Format("BewegungenKassa.BelegkreisID = {0}", BelegkreisID))
            ' Payment kinds 93 and 94 are kept out of this deduction, so amounts of those kinds
            ' stay in the cash balance.
            SQLString.AppendSearchCondition(String.Format("ZahlungenKassa.Art <> {0}", 93))
            SQLString.AppendSearchCondition(String.Format("ZahlungenKassa.Art <> {0}", 94))
            DTBeleg = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeKartenzahlungen")) Then
                        KassaStand -= CDec(.Item("SummeKartenzahlungen"))
                    End If
                End With
            End If

            'Seite 3 Button Ausgabenumsätze
            SQLString.Clear()
            SQLString.AppendLine("SELECT SUM(Betrag) AS SummeAusgaben FROM BewegungenKassa")
            ' Kennzeichen 1, 4 and 7 are summed as outgoing amounts and subtracted in full.
            SQLString.AppendSearchCondition("(Kennzeichen = 1 OR Kennzeichen = 4 OR Kennzeichen = 7)")
            SQLString.AppendSearchCondition(String.Format("Datum = {0}", KassaDatumDecimal))
            SQLString.AppendSearchCondition(String.Format("BelegkreisID = {0}", BelegkreisID))

            DTBeleg = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeAusgaben")) Then
                        KassaStand -= CDec(.Item("SummeAusgaben"))
                    End If
                End With
            End If

            'Seite 4 Button Ausgangsremittenden
            SQLString.Clear()
            ' Credit and voucher amounts from invoice details of the day's forms in this series
            ' are subtracted. Unlike the sales query, this join does not filter on POSFlag.
            SQLString.AppendLine("SELECT SUM(Rechnungdetails.Kredit) AS SummeKredit, SUM(Rechnungdetails.Guthaben) AS SummeGuthaben FROM Formulare INNER JOIN Rechnungdetails ON Formulare.ID = Rechnungdetails.FormularID")
            SQLString.AppendSearchCondition(String.Format("Formulare.BelegkreisID = {0}", BelegkreisID))
            SQLString.AppendSearchCondition(String.Format("Formulare.Datum = {0}", KassaDatumDecimal))
            DTBeleg = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeKredit")) Then
                        KassaStand -= CDec(.Item("SummeKredit"))
                    End If
                    If Not IsDBNull(.Item("SummeGuthaben")) Then
                        KassaStand -= CDec(.Item("SummeGuthaben"))
                    End If
                End With
            End If

            SQLString.Clear()
            'Kartenzahlungen aus Umsätze raus rechnen
            SQLString.AppendLine("SELECT SUM(ZahlungenKassa.Betrag) AS SummeKartenzahlungen FROM Formulare INNER JOIN ZahlungenKassa ON Formulare.ID = ZahlungenKassa.FormulareID")
            SQLString.AppendSearchCondition(String.Format("Formulare.BelegkreisID = {0}", BelegkreisID))
            SQLString.AppendSearchCondition(String.Format("Formulare.Datum = {0}", KassaDatumDecimal))
            SQLString.AppendSearchCondition("(Formulare.POSFlag = 0 Or Formulare.POSFlag Is NULL)")
            SQLString.AppendSearchCondition(String.Format("ZahlungenKassa.Art <> {0}", 93))
            SQLString.AppendSearchCondition(String.Format("ZahlungenKassa.Art <> {0}", 94))
            DTBeleg = DB.GetData(SQLString.ToString)
            If DTBeleg.Rows.Count > 0 Then
                With DTBeleg.Rows(0)
                    If Not IsDBNull(.Item("SummeKartenzahlungen")) Then
                        KassaStand -= CDec(.Item("SummeKartenzahlungen"))
                    End If
                End With
            End If

            ' The result is rounded to two decimals only at the end, so intermediate sums are not
            ' rounded one by one.
            Return KassaStand.Rounded(2)
        End Using
    End Function

#End Region

#Region "Navigationsbuttons festlegen"

    ''' <summary>
    ''' Parses a space-separated setting such as "AG 12/5 34/-10". The first token picks article
    ''' groups (AG) or price groups (PG). Each later token is "key/percent" and is stored as a
    ''' fraction, so 12/5 becomes key 12 with 0.05, and 34/-10 becomes key 34 with -0.1.
    ''' </summary>
    Private Shared Sub SetEinstellungenProzentgruppen(ByVal Einstellungen As IEinstellungenKassa, ByVal DataProzentGruppen As String)
        If DataProzentGruppen = "" Then
            Exit Sub
        End If
        Dim SpaceString As String = Space(1)
        Dim Prozentgruppen() As String = Split(DataProzentGruppen, SpaceString)
        ' An unknown first token leaves the settings untouched and adds no group entries.
        If Prozentgruppen(0) = "AG" Then
            Einstellungen.EinstellungenPreise.ProzentGruppe = Prozentgruppe.ArtikelGruppe
        ElseIf Prozentgruppen(0) = "PG" Then
            Einstellungen.EinstellungenPreise.ProzentGruppe = Prozentgruppe.PreisGruppe
        Else
            Exit Sub
        End If
        For i As Integer = 1 To UBound(Prozentgruppen)
            ' Empty tokens, which come from consecutive spaces, are skipped. A non-empty token
            ' without a "/" would fail on GruppenKey(1).
            If Prozentgruppen(i) <> "" Then
                Dim GruppenKey() As String = Split(Prozentgruppen(i), "/")
                Einstellungen.EinstellungenPreise.ProzentVeraenderungGruppen.Add(CLng(GruppenKey(0)), CDec(GruppenKey(1)) / 100)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the admin-mode data into lists the caller supplies, adding to their current contents
    ''' rather than replacing them. Till assignments, active branch stores and till receipt series
    ''' are all read over one connection.
    ''' </summary>
    Public Shared Sub OnNavigationsButtonsAdminModus(ByVal KassaDataItems As List(Of INavigationsButtonKassaDataItem), _
                                                     ByVal Filiallager As List(Of IFiliallager), _
                                                     ByVal Belegkreise As List(Of IKassaBelegkreis))

        Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            KassaDataItems.AddRange(GetNavigationsButtonKassaDataItemsData(DB))
            Filiallager.AddRange(GetFiliallager(DB))
            Belegkreise.AddRange(GetBelegkreise(DB))
        End Using
    End Sub

    Private Shared Function GetBelegkreise(ByVal DB As DatabaseConnection32) As IEnumerable(Of IKassaBelegkreis)
        Dim Ret As New List(Of IKassaBelegkreis)
        ' Only series with Status 0, Formularart 1 and a positive KassaNummer are returned, sorted
        ' by till number. The Status and Formularart columns are selected but not copied into the
        ' items.
        Dim DT As DataTable = DB.GetData("SELECT Status, Formularart, KassaNummer, ID, FiliallagerID FROM Belegkreise WHERE Status = 0 AND Formularart = 1 AND KassaNummer > 0 ORDER BY KassaNummer")
        For Each DRow As DataRow In DT.Rows
            Dim Kasse As New KassaBelegkreis
            Kasse.ID = CLng(DRow("ID"))
            Kasse.KassaNummer = CInt(DRow("KassaNummer"))
            Kasse.FiliallagerID = CLng(DRow("FiliallagerID"))
            Ret.Add(Kasse)
        Next
        Return Ret
    End Function

    Private Shared Function GetFiliallager(ByVal DB As DatabaseConnection32) As IEnumerable(Of IFiliallager)
        Dim Ret As New List(Of IFiliallager)
        ' Inactive branch stores are excluded. The rest come back in ID order with only ID and
        ' Bezeichnung set.
        Dim DT As DataTable = DB.GetData("SELECT Inaktiv, ID, Bezeichnung FROM Filiallager WHERE Inaktiv = 0 ORDER BY ID")
        For Each DRow As DataRow In DT.Rows
            Dim Fillager As New Filiallager
            Fillager.ID = CLng(DRow("ID"))
            Fillager.Bezeichnung = CStr(DRow("Bezeichnung"))
            Ret.Add(Fillager)
        Next
        Return Ret
    End Function

    ''' <summary>
    ''' When the caller passes a connection it is used and left open. When the caller passes
    ''' Nothing, a connection is opened for this call alone and disposed afterwards.
    ''' </summary>
    Public Shared Function GetNavigationsButtonKassaDataItems(ByVal DB As DatabaseConnection32) As IEnumerable(Of INavigationsButtonKassaDataItem)
        If DB IsNot Nothing Then
            Return GetNavigationsButtonKassaDataItemsData(DB)
        End If
        Using DB1 As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            Return GetNavigationsButtonKassaDataItemsData(DB1)
        End Using
    End Function

    Private Shared Function GetNavigationsButtonKassaDataItemsData(ByVal DB As DatabaseConnection32) As IEnumerable(Of INavigationsButtonKassaDataItem)
        ' Every till assignment row is returned, grouped by button through the sort. A row carries
        ' either a BelegkreisID or a FiliallagerID, and the save logic below writes 0 into the
        ' other column.
        Dim DT As DataTable = DB.GetData("SELECT * FROM POSNavButtonsKassen ORDER BY POSNavButtonID")

        Dim Ret As New List(Of INavigationsButtonKassaDataItem)
        For Each DRow As DataRow In DT.Rows
            Dim Kasse As New NavigationsButtonKassaDataItem
            Kasse.ID = CLng(DRow.Item("ID"))
            Kasse.NavigationsButtonID = CLng(DRow.Item("POSNavButtonID"))
            Kasse.BelegkreisID = CLng(DRow.Item("BelegkreisID"))
            Kasse.FiliallagerID = CLng(DRow.Item("FiliallagerID"))
            Ret.Add(Kasse)
        Next

        Return Ret
    End Function


    ''' <summary>
    ''' Builds the button list in OrderNumber order. Favorite buttons keep only ID, Index and Text.
    ''' Product-group buttons are also resolved against the Warengruppen collection to get
    ''' DatensatzID and DefaultText.
    ''' </summary>
    Public Shared Function GetNavigationsButtons(ByVal Warengruppen As WarengruppenCollection) As IEnumerable(Of INavigationsButton)
        Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            Dim DT As DataTable = DB.GetData("SELECT * FROM POSNavButtons ORDER BY OrderNumber ")
            Dim Ret As New List(Of INavigationsButton)
            For Each DRow As DataRow In DT.Rows
                Dim Item As New NavigationsButton
                If CBool(DRow.Item("Favorit")) Then
                    Item.Type = NavigationsButtonType.Favorit
                Else
                    Item.Type = NavigationsButtonType.Warengruppe
                    ' Lookup uses the article group and sub-group pair stored on the row.
                    Dim WarengruppenCollectionItem As WarengruppenCollectionItem = Warengruppen.GetWarengruppe(CLng(DRow.Item("ArtikelgruppenID")), CLng(DRow.Item("UntergruppenID")))
                    If WarengruppenCollectionItem Is Nothing Then
                        ' If the pair is not in the collection, the sub-group is loaded from the
                        ' database and appended to the collection passed in. That changes the
                        ' caller's collection, and later rows for the same pair then find it
                        ' directly.
                        Dim NewItem As WarengruppenCollectionItem = GetWarengruppenCollectionInsertItem(DB, CLng(DRow.Item("ArtikelgruppenID")), CLng(DRow.Item("UntergruppenID")))
                        If NewItem Is Nothing Then
                            ' A product-group button whose sub-group cannot be found anywhere is
                            ' left out of the result and is not deleted.
                            Continue For
                        Else
                            WarengruppenCollectionItem = NewItem
                            Warengruppen.Items.Add(NewItem)
                        End If
                    End If
                    Item.DatensatzID = Warengruppen.GetDatensatzID(WarengruppenCollectionItem)
                    ' A non-empty AnzeigeText takes priority over Bezeichnung for the default
                    ' label.
                    If WarengruppenCollectionItem.AnzeigeText <> "" Then
                        Item.DefaultText = WarengruppenCollectionItem.AnzeigeText
                    Else
                        Item.DefaultText = WarengruppenCollectionItem.Bezeichnung
                    End If
                End If
                Item.ID = CLng(DRow.Item("ID"))
                Item.Index = CInt(DRow.Item("OrderNumber"))
                Item.Text = CStr(DRow.Item("Text"))
                Ret.Add(Item)
            Next
            Return Ret
        End Using
    End Function

    ''' <summary>
    ''' Loads a sub-group by UntergruppenID alone. The article group ID is copied from the argument
    ''' and is not checked against the database. Returns Nothing unless exactly one row is found.
    ''' </summary>
    Private Shared Function GetWarengruppenCollectionInsertItem(ByVal DB As DatabaseConnection32, ArtikelgruppenID As Long, UntergruppenID As Long) As WarengruppenCollectionItem
        Dim SB As New System.Text.StringBuilder(100)
        SB.AppendLine("SELECT TOP 1 ID, Nummer, Bezeichnung")
        SB.AppendLine("FROM BezeichnungUntergruppen")
        SB.AppendLine(String.Format("WHERE ID = {0}", UntergruppenID))

        Dim DT As DataTable = DB.GetData(SB.ToString())

        If DT.Rows.Count = 1 Then
            With DT.Rows(0)
                Dim Ret As New WarengruppenCollectionItem
                Ret.ArtikelgruppenID = ArtikelgruppenID
                Ret.UntergruppenID = UntergruppenID
                Ret.Nummer = CStr(.Item("Nummer"))
                Ret.Bezeichnung = CStr(.Item("Bezeichnung"))
                Return Ret
            End With
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts or updates one button row and then rewrites its till assignments in the same
    ''' transaction. Either both are committed or neither is.
    ''' </summary>
    Public Shared Sub NavigationsButtonSpeichern(ByVal Warengruppen As WarengruppenCollection, _
                                                 ByVal NavigationsButton As INavigationsButton, _
                                                 ByVal Einstellungen As IEinstellungenKassa)

        Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction
                Dim DT As DataTable = DB.GetDataTableNavigationsButtons($"SELECT * FROM POSNavButtons WHERE ID = {NavigationsButton.ID}", Transaction)
                Dim Item As DataRow = Nothing
                ' ID 0 marks a new button. The select for ID 0 is only used to get the table
                ' schema, and a new row is created with a placeholder ID. For a non-zero ID the
                ' row must exist, or Rows(0) throws.
                If NavigationsButton.ID = 0 Then
                    Item = DT.NewRow()
                    Item("ID") = 0
                Else
                    Item = DT.Rows(0)
                End If
                If NavigationsButton.Type = NavigationsButtonType.Warengruppe Then
                    ' The DatensatzID held by the button is used as the key into the Warengruppen
                    ' collection, the same value GetNavigationsButtons set from GetDatensatzID.
                    ' Favorite buttons store 0 for both group IDs.
                    Dim Warengruppe As WarengruppenCollectionItem = Warengruppen.GetWarengruppe(CInt(NavigationsButton.DatensatzID))
                    Item("ArtikelgruppenID") = Warengruppe.ArtikelgruppenID
                    Item("UntergruppenID") = Warengruppe.UntergruppenID
                Else
                    Item("ArtikelgruppenID") = 0
                    Item("UntergruppenID") = 0
                End If
                Item("Favorit") = (NavigationsButton.Type = NavigationsButtonType.Favorit)
                Item("Text") = NavigationsButton.Text
                Item("OrderNumber") = NavigationsButton.Index
                If NavigationsButton.ID = 0 Then
                    DT.Rows.Add(Item)
                End If
                DB.UpdateData(DT, Transaction)
                ' The new key is read back from the row after UpdateData. This must happen before
                ' the assignments are saved, because they are written with Button.ID as
                ' POSNavButtonID.
                If NavigationsButton.ID = 0 Then
                    NavigationsButton.ID = CLng(Item("ID"))
                End If

                NavigationsButtonKassaDefinitionSpeichern(NavigationsButton, Einstellungen, DB, Transaction)

                Transaction.Commit()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reconciles POSNavButtonsKassen with the till selection tree. Rows for unchecked or unknown
    ''' entries are deleted and recorded through GeloeschteDSMerken, and checked entries that have
    ''' no row yet are added. All changes are written in one UpdateData call at the end.
    ''' </summary>
    Private Shared Sub NavigationsButtonKassaDefinitionSpeichern(ByVal Button As INavigationsButton, _
                                                                 ByVal Einstellungen As IEinstellungenKassa, _
                                                                 ByVal DB As DatabaseConnection32, _
                                                                 ByVal Transaction As IDbTransaction)
        Dim SqlSelect As String = $"SELECT * FROM POSNavButtonsKassen WHERE POSNavButtonID = {Button.ID}"
        Dim DT As DataTable = DB.GetDataTablePOSNavButtonsKassen(SqlSelect, Transaction)


        ' When the first selection entry is checked, every assignment row is removed, so the
        ' button has no till restriction at all.
        If Button.KassenAuswahl.First.Checked Then
            'Alles löschen - bis auf den ersten Eintrag der immer false ist
            For Each Row As DataRow In DT.Rows
                GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSNavButtonsKassen", CLng(Row.Item("ID")))
                Row.Delete()
            Next
        Else
            Dim AllItems As IEnumerable(Of INavigationsButtonKassaItem) = GetAllNavigationsButtonKassaItems(Button.KassenAuswahl)

            Dim Recherchierte As New List(Of INavigationsButtonKassaItem)

            For Each Row As DataRow In DT.Rows
                Dim FiliallagerID As Long = CLng(Row.Item("FiliallagerID"))
                Dim BelegkreisID As Long = CLng(Row.Item("BelegkreisID"))

                ' A row with a FiliallagerID is matched by branch store, and otherwise by receipt
                ' series. Every matched entry is remembered, even if its row is then deleted, so
                ' the add loop below will not recreate that row.
                If FiliallagerID > 0 Then
                    Dim Item As INavigationsButtonKassaItem = AllItems.Where(Function(KassenAuswahlItem) KassenAuswahlItem.FiliallagerID = FiliallagerID).FirstOrDefault
                    If Item IsNot Nothing Then
                        Recherchierte.Add(Item)
                    End If
                    If Item Is Nothing OrElse (Item IsNot Nothing AndAlso Not Item.Checked) Then
                        GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSNavButtonsKassen", CLng(Row.Item("ID")))
                        Row.Delete()
                    End If
                Else
                    Dim Item As INavigationsButtonKassaItem = AllItems.Where(Function(KassenAuswahlItem) KassenAuswahlItem.BelegkreisID = BelegkreisID).FirstOrDefault
                    If Item IsNot Nothing Then
                        Recherchierte.Add(Item)
                    End If
                    ' A series row is also deleted when its parent branch store is checked,
                    ' because the branch-level row then covers all of that store's tills.
                    If Item Is Nothing OrElse (Item IsNot Nothing AndAlso Not Item.Checked OrElse (Item.Parent IsNot Nothing AndAlso Item.Parent.Checked)) Then
                        GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSNavButtonsKassen", CLng(Row.Item("ID")))
                        Row.Delete()
                    End If
                End If
            Next

            'Liste der noch nicht vorhadenen Einträge zufügen
            For Each Auswahl As INavigationsButtonKassaItem In AllItems.Where(Function(KassenAuswahlItem) KassenAuswahlItem.Checked)
                If Not Recherchierte.Contains(Auswahl) Then
                    If Auswahl.BelegkreisID > 0 Then
                        ' For the same reason, a checked series is only added when its parent
                        ' branch store is unchecked. This avoids a series row next to a store row
                        ' that already covers it.
                        If Not Auswahl.Parent.Checked Then  'Nur hinzufügen wenn nicht Filiallager angeklickt
                            Dim NewRow As DataRow = DT.NewRow
                            NewRow("ID") = 0
                            NewRow("POSNavButtonID") = Button.ID
                            NewRow("BelegkreisID") = Auswahl.BelegkreisID
                            NewRow("FiliallagerID") = 0
                            DT.Rows.Add(NewRow)
                        End If
                    ElseIf Auswahl.FiliallagerID > 0 Then
                        Dim NewRow As DataRow = DT.NewRow
                        NewRow("ID") = 0
                        NewRow("POSNavButtonID") = Button.ID
                        NewRow("BelegkreisID") = 0
                        NewRow("FiliallagerID") = Auswahl.FiliallagerID
                        DT.Rows.Add(NewRow)
                    End If
                End If
            Next

        End If
        DB.UpdateData(DT, Transaction)

    End Sub

    ''' <summary>
    ''' Deletes a button in one transaction. First the product buttons whose FavoritenID points to
    ''' it are removed, then the button row itself, then its till assignments. Each removed row is
    ''' recorded through GeloeschteDSMerken. Nothing is committed unless every step succeeds, and
    ''' disposing the uncommitted transaction rolls it back.
    ''' </summary>
    Public Shared Sub NavigationsButtonLoeschen(ByVal NavigationsButton As INavigationsButton, ByVal Einstellungen As IEinstellungenKassa)
        Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess()
            Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()

                Dim DT As DataTable = DB.GetDataTableProduktButtons($"SELECT * FROM POSProduktButtons WHERE FavoritenID = {NavigationsButton.ID}", Transaction)
                For Each DRow As DataRow In DT.Rows
                    GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSProduktButtons", CLng(DRow.Item("ID")))
                    DRow.Delete()
                Next
                DB.UpdateData(DT, Transaction)

                Dim DT1 As DataTable = DB.GetDataTableNavigationsButtons($"SELECT * FROM POSNavButtons WHERE ID = {NavigationsButton.ID}", Transaction)
                ' The button row must exist. With no row for this ID, Rows(0) throws, and the
                ' product-button deletions above are not committed.
                DT1.Rows(0).Delete()
                DB.UpdateData(DT1, Transaction)

                GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSNavButtons", NavigationsButton.ID)

                NavigationsButtonKassaDefinitionLoeschen(NavigationsButton, Einstellungen, DB, Transaction)

                Transaction.Commit()
            End Using
        End Using
    End Sub

#End Region


End Class
End Namespace

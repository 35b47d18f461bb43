' Persists the touch register's button layouts (navigation button order, product buttons, option
' buttons with their product-group assignments, and function buttons) by loading rows into
' DataTables, editing them and writing them back through DB.UpdateData. Public methods open their
' own DatabaseConnection32 and transaction and commit at the end. Private helpers take the
' caller's DB and transaction and never commit, so they only take effect inside such a scope. New
' rows are inserted with ID 0, and the ID found in the row after UpdateData is written back into
' the button object. Later steps such as saving assignments or repeated saves rely on that ID.
' Each deleted row's table name and ID are passed to GeloeschteDSMerken in the same transaction.
Imports MIVETIA.POS.Touch

Namespace POS.Fakt32.Data

    Partial Public NotInheritable Class DataAccess32

        ''' <summary>
        ''' Removes every POSNavButtonsKassen row of one navigation button, passing each row's ID to
        ''' GeloeschteDSMerken before marking it deleted. It runs in the caller's transaction and
        ''' does not commit, so the caller decides whether the deletions persist.
        ''' </summary>
        Private Shared Sub NavigationsButtonKassaDefinitionLoeschen( _
                ByVal Button As INavigationsButton,
                ByVal Einstellungen As IEinstellungenKassa,
                ByVal DB As DatabaseConnection32,
                ByVal Transaction As IDbTransaction)

            Dim Where As String = String.Format("SELECT * FROM POSNavButtonsKassen WHERE POSNavButtonID = {0}", Button.ID)
            Dim data As DataTable = DB.GetDataTablePOSNavButtonsKassen(Where, Transaction)

            For Each d As DataRow In data.Rows
                GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSNavButtonsKassen", CType(d("ID"), Long))
                d.Delete()
            Next

            ' UpdateData receives the table with all rows in Deleted state, so one call removes
            ' them together; if the button has no rows, nothing changes.
            DB.UpdateData(data, Transaction)
        End Sub

#Region "Navigationsbuttons Touch"
        ''' <summary>
        ''' Writes each button's Index from the collection into POSNavButtons.OrderNumber. Rows
        ''' whose ID has no matching button keep their stored order.
        ''' </summary>
        Public Shared Sub NavigationsButtonReihenfolgeSpeichern(ByVal NavigationsButtons As INavigationsButtonsCollection)
            Dim sql As String = "SELECT ID, OrderNumber FROM POSNavButtons"
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    Dim data As DataTable = DB.GetDataTableNavigationsButtons(sql, Transaction)
                    ' Example: a row with ID 12 and OrderNumber 3, and a button 12 with Index 5,
                    ' becomes OrderNumber 5. A row already equal is left unmodified, so UpdateData
                    ' only sends changed rows.
                    For Each d As DataRow In data.Rows
                        Dim NavigationsButton As INavigationsButton = NavigationsButtons.Where(Function(b) b.ID = CType(d("ID"), Long)).FirstOrDefault
                        If Not NavigationsButton Is Nothing Then
                            If CType(d("OrderNumber"), Integer) <> NavigationsButton.Index Then
                                d("OrderNumber") = NavigationsButton.Index
                            End If
                        End If
                    Next
                    DB.UpdateData(data, Transaction)
                    Transaction.Commit()
                End Using
            End Using
        End Sub
#End Region

#Region "Produktbuttons Touch"

        ''' <summary>
        ''' True only when exactly one Artikelstamm row with this ID has KennzeichenTextil other
        ''' than 1 and StatusArtikel below 2. Zero matches, or an ID of 0 with no such row, yields
        ''' False.
        ''' </summary>
        Private Shared Function IstAktuellerArtikel(ByVal DB As DatabaseConnection32, ByVal Transaction As IDbTransaction, ArtikelID As Long) As Boolean
            Dim sql As String = String.Format("SELECT ID, StatusArtikel, KennzeichenTextil FROM Artikelstamm WHERE ID = {0} AND KennzeichenTextil <> 1 AND StatusArtikel < 2", ArtikelID)
            Dim dt As DataTable = DB.GetData(sql, Transaction)
            Return dt.Rows.Count = 1
        End Function

        ''' <summary>
        ''' True only when the product group with this ID exists with Status 0.
        ''' </summary>
        Private Shared Function IstAktuelleGruppe(ByVal DB As DatabaseConnection32, ByVal Transaction As IDbTransaction, GruppeID As Long) As Boolean
            Dim sql As String = String.Format("SELECT ID, Status FROM BezeichnungArtikelgruppen WHERE Status = 0 AND ID = {0}", GruppeID)
            Dim dt As DataTable = DB.GetData(sql, Transaction)
            Return dt.Rows.Count = 1
        End Function

        ''' <summary>
        ''' True only when the subgroup with this ID exists with Status 0.
        ''' </summary>
        Private Shared Function IstAktuelleUGruppe(ByVal DB As DatabaseConnection32, ByVal Transaction As IDbTransaction, UGruppeID As Long) As Boolean
            Dim sql As String = String.Format("SELECT ID, Status FROM BezeichnungUntergruppen WHERE Status = 0 AND ID = {0}", UGruppeID)
            Dim dt As DataTable = DB.GetData(sql, Transaction)
            Return dt.Rows.Count = 1
        End Function

        ''' <summary>
        ''' Inserts or updates the POSProduktButtons row for one slot of a favourites area, all in
        ''' one transaction. For an unsaved button (ID 0), it first looks for a row already
        ''' occupying the same FavoritenID and PositionIndex. If that row still points to a current
        ''' article, group or subgroup, it refuses with an exception. Otherwise the row's ID is
        ''' reused, so the stale slot is overwritten rather than duplicated.
        ''' </summary>
        Public Shared Sub ProduktButtonSpeichern(Warengruppen As WarengruppenCollection, ProduktButton As IProduktButton, FavoritenBereich As INavigationsButton)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()

                    Dim pid As Long = ProduktButton.ID
                    If pid = 0 Then

                        Dim sql2 As String = String.Format("SELECT * FROM POSProduktButtons WHERE FavoritenID = {0} AND PositionIndex = {1}", FavoritenBereich.ID, ProduktButton.PositionIndex)
                        Dim dt2 As DataTable = DB.GetData(sql2, Transaction)
                        ' Count is used as a Boolean here, so any nonzero number of rows enters
                        ' the block and only the first row is examined.
                        If dt2.Rows.Count Then
                            Dim d As DataRow = dt2.Rows(0)
                            ' The three IDs are combined with bitwise Or, which is nonzero when at
                            ' least one of them is nonzero. A slot with all three at 0 skips the
                            ' check and is reused directly.
                            If CType(d("ArtikelID"), Long) Or CType(d("ArtikelgruppenID"), Long) Or CType(d("UntergruppenID"), Long) Then
                                Dim warengruppe As Boolean = False
                                ' The branch is chosen by the type of the button being saved, not
                                ' by what the stored row holds.
                                If ProduktButton.Type = ProduktButtonType.Produkt Then
                                    If IstAktuellerArtikel(DB, Transaction, CType(d("ArtikelID"), Long)) Then
                                        warengruppe = True
                                    End If
                                Else
                                    ' Example: stored ArtikelID 0, ArtikelgruppenID 5,
                                    ' UntergruppenID 0 takes the group branch below. If group 5
                                    ' has Status 0 the save throws; otherwise the row's ID is
                                    ' taken over and its content replaced.
                                    If CType(d("UntergruppenID"), Long) <> 0 AndAlso CType(d("ArtikelID"), Long) = 0 Then
                                        If Not Warengruppen.GetWarengruppe(CType(d("ArtikelgruppenID"), Long), CType(d("UntergruppenID"), Long)) Is Nothing AndAlso IstAktuelleUGruppe(DB, Transaction, CType(d("UntergruppenID"), Long)) Then
                                            warengruppe = True
                                        End If
                                    Else
                                        If IstAktuelleGruppe(DB, Transaction, CType(d("ArtikelgruppenID"), Long)) AndAlso CType(d("ArtikelID"), Long) = 0 Then
                                            warengruppe = True
                                        End If
                                    End If
                                End If
                                If warengruppe = True Then
                                    Throw New MIVETIAException("Dieser Button wurde in der Zwischenzeit im Netzwerk bearbeitet.")
                                End If
                            End If
                            ' Reached also when the existing slot is empty or its target is no
                            ' longer current, so the following query loads that row for
                            ' overwriting.
                            pid = CType(d("ID"), Long)
                        End If

                    End If

                    Dim sql As String = String.Format("SELECT * FROM POSProduktButtons WHERE ID = {0}", pid)
                    Dim data As DataTable = DB.GetDataTableProduktButtons(sql, Transaction)
                    Dim r As DataRow = Nothing
                    ' A new row is built when no ID is known or the row with that ID no longer
                    ' exists. Resetting ProduktButton.ID to 0 makes the block after UpdateData
                    ' copy the newly assigned ID into the button.
                    If pid = 0 Or data.Rows.Count = 0 Then
                        ProduktButton.ID = 0
                        r = data.NewRow
                        r("ID") = 0
                    Else
                        r = data.Rows(0)
                    End If

                    ' Group buttons store group and subgroup and clear the article; product
                    ' buttons do the opposite. A row therefore references either an article or a
                    ' group, which the slot check above relies on.
                    If ProduktButton.Type = ProduktButtonType.Warengruppe Then
                        Dim w As WarengruppenCollectionItem = Warengruppen.GetWarengruppe(CInt(ProduktButton.DatensatzID))
                        r("ArtikelgruppenID") = w.ArtikelgruppenID
                        r("UntergruppenID") = w.UntergruppenID
                        r("ArtikelID") = 0
                    Else
                        r("ArtikelgruppenID") = 0
                        r("UntergruppenID") = 0
                        r("ArtikelID") = CInt(ProduktButton.DatensatzID)
                    End If

                    r("FavoritenID") = FavoritenBereich.ID
                    r("Text") = ProduktButton.TextOptional
                    r("PositionIndex") = ProduktButton.PositionIndex
                    ' Only a row created by NewRow is still Detached; a loaded row is already in
                    ' the table and must not be added twice.
                    If r.RowState = DataRowState.Detached Then
                        data.Rows.Add(r)
                    End If
                    DB.UpdateData(data, Transaction)
                    If ProduktButton.ID = 0 Then
                        ProduktButton.ID = CType(r("ID"), Long)
                    End If
                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes the product button's row if it exists and calls GeloeschteDSMerken with the
        ''' button's ID. That call is made even when no row was found.
        ''' </summary>
        Public Shared Sub ProduktButtonLoeschen(ByVal ProduktButton As IProduktButton, Einstellungen As IEinstellungenKassa)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    Dim sql As String = String.Format("SELECT * FROM POSProduktButtons WHERE ID = {0}", ProduktButton.ID)
                    Dim data As DataTable = DB.GetDataTableProduktButtons(sql, Transaction)
                    If data.Rows.Count Then
                        data.Rows(0).Delete()
                    End If
                    DB.UpdateData(data, Transaction)
                    GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSProduktButtons", ProduktButton.ID)
                    Transaction.Commit()
                End Using
            End Using
        End Sub

#End Region

#Region "Optionsbuttons Touch"
        ''' <summary>
        ''' Loads all option buttons ordered by PositionIndex, then runs one extra query per button
        ''' to attach its group assignments. No transaction is used, so with N buttons there are N +
        ''' 1 reads.
        ''' </summary>
        Public Shared Function GetOptionsButtons() As IEnumerable(Of IOptionsButton)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Dim result As New List(Of IOptionsButton)
                Dim sql As New SQLStringBuilder
                sql.Append("SELECT * FROM POSOptionButtons ORDER BY PositionIndex")
                Dim data As DataTable = DB.GetData(sql.ToString)
                For Each d As DataRow In data.Rows
                    Dim button As New OptionsButton
                    button.ID = CType(d("ID"), Long)
                    button.Text = CType(d("Text"), String)
                    button.Preis = CType(d("Preis"), Decimal)
                    button.PositionIndex = CType(d("PositionIndex"), Integer)

                    Dim sql2 As String = String.Format("SELECT * From POSOptionButtonsZuordnung WHERE POSOptionButtonID = {0}", button.ID)
                    Dim data2 As DataTable = DB.GetData(sql2)
                    For Each d2 As DataRow In data2.Rows
                        Dim oz As New OptionButtonsZuordnung
                        oz.ID = CType(d2("ID"), Long)
                        oz.POSOptionButtonID = CType(d2("POSOptionButtonID"), Long)
                        oz.ArtikelgruppenID = CType(d2("ArtikelgruppenID"), Long)
                        oz.UntergruppenID = CType(d2("UntergruppenID"), Long)
                        button.ZuordnungenDataCollection.Add(oz)
                    Next

                    result.Add(button)
                Next
                Return result
            End Using

        End Function

        ''' <summary>
        ''' Inserts or updates one option button and then replaces its group assignments, all in one
        ''' transaction. Assignments are saved after UpdateData because a new button only has its
        ''' real ID at that point, and each new assignment row stores that ID.
        ''' </summary>
        Public Shared Sub OptionsButtonSpeichern(Button As IOptionsButton, Einstellungen As IEinstellungenKassa)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    Dim sql As New SQLStringBuilder
                    sql.AppendLine("SELECT * FROM POSOptionButtons")
                    sql.AppendSearchCondition(String.Format("ID = {0}", Button.ID))
                    Dim data As DataTable = DB.GetDataTablePOSOptionButtons(sql.ToString, Transaction)
                    ' With an ID filter at most one row is expected; more than one aborts before
                    ' anything is written.
                    If data.Rows.Count > 1 Then
                        Throw New InvalidOperationException("Es wurden mehrere Ergebnisse gefunden")
                    End If
                    Dim d As DataRow = Nothing
                    If Button.ID = 0 Then
                        d = data.NewRow
                        d("ID") = 0
                    Else
                        d = data.Rows(0)
                    End If

                    d("Text") = Button.Text
                    d("Preis") = Button.Preis
                    d("PositionIndex") = Button.PositionIndex

                    If Button.ID = 0 Then
                        data.Rows.Add(d)
                    End If

                    DB.UpdateData(data, Transaction)

                    If Button.ID = 0 Then
                        Button.ID = CType(d("ID"), Long)
                    End If

                    POSOptionButtonsZuordnungSpeichern(Button, Einstellungen, DB, Transaction)

                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Brings POSOptionButtonsZuordnung in line with the button's GruppenAuswahl. If the first
        ''' selection item is checked, every assignment row is deleted and none is added. Otherwise
        ''' existing rows are matched to the selection items and removed when unmatched or
        ''' unchecked, and checked items without a row are inserted. Everything is written by one
        ''' UpdateData in the caller's transaction.
        ''' </summary>
        Private Shared Sub POSOptionButtonsZuordnungSpeichern( _
                ByVal Button As IOptionsButton,
                ByVal Einstellungen As IEinstellungenKassa,
                ByVal DB As DatabaseConnection32,
                ByVal Transaction As IDbTransaction)

            Dim Where As String = String.Format("SELECT * FROM POSOptionButtonsZuordnung WHERE POSOptionButtonID = {0}", Button.ID)
            Dim data As DataTable = DB.GetDataTablePOSOptionButtonsZuordnung(Where, Transaction)

            If Button.GruppenAuswahl.First.Checked Then
                For Each d As DataRow In data.Rows
                    GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSOptionButtonsZuordnung", CType(d("ID"), Long))
                    d.Delete()
                Next
            Else

                ' Items come from GetAllOptionsButtonZuordnungItems. NotDelete collects the items
                ' that already have a matching row, so the insert loop below skips them.
                Dim ZuordnungsItems As IEnumerable(Of IWarengruppenAuswahlItem) = GetAllOptionsButtonZuordnungItems(Button.GruppenAuswahl)
                Dim NotDelete As New List(Of IWarengruppenAuswahlItem)
                For Each d As DataRow In data.Rows
                    Dim Gruppe As Long = CType(d("ArtikelgruppenID"), Long)
                    Dim Untergruppe As Long = CType(d("UntergruppenID"), Long)

                    ' A row with a group and no subgroup is a group-level assignment and matches
                    ' only items flagged as Gruppe with the same ArtikelgruppenID. Every other row
                    ' is matched by UntergruppenID alone.
                    If Gruppe > 0 AndAlso Untergruppe = 0 Then
                        Dim ZItem As IWarengruppenAuswahlItem = ZuordnungsItems.Where(Function(i)
                                                                                          Return i.ArtikelgruppenID = Gruppe AndAlso
                                                                                                i.Gruppe = True
                                                                                      End Function).FirstOrDefault
                        If Not ZItem Is Nothing Then
                            NotDelete.Add(ZItem)
                        End If
                        ' Example: rows for group 3 and subgroup 7, items with group 3 checked,
                        ' subgroup 7 unchecked and subgroup 9 checked. The group 3 row stays, the
                        ' subgroup 7 row is deleted, and the loop below adds a row for subgroup 9.
                        If ZItem Is Nothing OrElse ZItem.Checked = False Then
                            GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSOptionButtonsZuordnung", CType(d("ID"), Long))
                            d.Delete()
                        End If
                    Else
                        Dim ZItem As IWarengruppenAuswahlItem = ZuordnungsItems.Where(Function(i)
                                                                                          Return i.UntergruppenID = Untergruppe
                                                                                      End Function).FirstOrDefault
                        If Not ZItem Is Nothing Then
                            NotDelete.Add(ZItem)
                        End If
                        If ZItem Is Nothing OrElse ZItem.Checked = False Then
                            GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSOptionButtonsZuordnung", CType(d("ID"), Long))
                            d.Delete()
                        End If
                    End If
                Next

                ' A checked item with a subgroup becomes a subgroup row; one with only a group
                ' becomes a group row with UntergruppenID 0. An item with both IDs at 0 adds
                ' nothing.
                For Each Z As IWarengruppenAuswahlItem In ZuordnungsItems.Where(Function(i) i.Checked)
                    If NotDelete.Contains(Z) Then Continue For
                    If Z.UntergruppenID > 0 Then
                        Dim dNew As DataRow = data.NewRow
                        dNew("ID") = 0
                        dNew("POSOptionButtonID") = Button.ID
                        dNew("UntergruppenID") = Z.UntergruppenID
                        dNew("ArtikelgruppenID") = Z.ArtikelgruppenID
                        data.Rows.Add(dNew)
                    ElseIf Z.ArtikelgruppenID > 0 Then
                        Dim dNew As DataRow = data.NewRow
                        dNew("ID") = 0
                        dNew("POSOptionButtonID") = Button.ID
                        dNew("UntergruppenID") = 0
                        dNew("ArtikelgruppenID") = Z.ArtikelgruppenID
                        data.Rows.Add(dNew)
                    End If
                Next

            End If

            DB.UpdateData(data, Transaction)
        End Sub

        ''' <summary>
        ''' Deletes the option button's row, passes its ID to GeloeschteDSMerken, then removes all
        ''' of its assignments. All three steps share one transaction, so they commit together or
        ''' not at all.
        ''' </summary>
        Public Shared Sub OptionsButtonLoeschen(ByVal Button As IOptionsButton, Einstellungen As IEinstellungenKassa)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    Dim sql As String = String.Format("SELECT * FROM POSOptionButtons WHERE ID = {0}", Button.ID)
                    Dim data As DataTable = DB.GetDataTablePOSOptionButtons(sql, Transaction)
                    data.Rows(0).Delete()
                    DB.UpdateData(data, Transaction)

                    GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSOptionButtons", Button.ID)

                    OptionsButtonZuordnungLoeschen(Button, Einstellungen, DB, Transaction)

                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes every assignment row of the option button, passing each row's ID to
        ''' GeloeschteDSMerken first. It runs in the caller's transaction and does not commit.
        ''' </summary>
        Private Shared Sub OptionsButtonZuordnungLoeschen( _
                ByVal Button As IOptionsButton,
                ByVal Einstellungen As IEinstellungenKassa,
                ByVal DB As DatabaseConnection32,
                ByVal Transaction As IDbTransaction)

            Dim Where As String = String.Format("SELECT * FROM POSOptionButtonsZuordnung WHERE POSOptionButtonID = {0}", Button.ID)
            Dim data As DataTable = DB.GetDataTablePOSOptionButtonsZuordnung(Where, Transaction)

            For Each d As DataRow In data.Rows
                GeloeschteDSMerken(DB, Transaction, Einstellungen, "POSOptionButtonsZuordnung", CType(d("ID"), Long))
                d.Delete()
            Next

            DB.UpdateData(data, Transaction)
        End Sub

#End Region

#Region "Functionsbuttons Touch"
        ''' <summary>
        ''' Loads the function buttons, ordered by the sum of Flag and ButtonIndex. Each stored
        ''' Funktion code is translated back to a FunktionsType through GetFunktionstypeMapping.
        ''' When not in ADMOfflineModus, an empty table is seeded with the set from
        ''' CreateFunktionsButtons(Konten, False). The flagged set from
        ''' CreateFunktionsButtons(Konten, True) is appended and saved whenever no button has Flag
        ''' above 0. In offline mode nothing is written, and an empty table returns an empty list.
        ''' </summary>
        Public Shared Function GetFunktionsButtons(ByVal Konten As IEnumerable(Of IKontoAuswahlItem), ByVal Einstellungen As IEinstellungenKassa) As IEnumerable(Of IFunktionsButton)

            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Dim dt As DataTable = DB.GetDataTableFunktionsButtons(String.Format("SELECT * FROM POSUserButtons ORDER BY Flag + ButtonIndex"))
                Dim result As New List(Of IFunktionsButton)
                Dim mapping As Dictionary(Of FunktionsType, Integer) = GetFunktionstypeMapping()
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        ' Reverse lookup by value. A code missing from the mapping yields the
                        ' enum's default value, because FirstOrDefault finds no pair.
                        Dim _Type As FunktionsType = mapping.Where(Function(m) m.Value = CType(dr("Funktion"), Integer)).Select(Function(m) m.Key).FirstOrDefault
                        If _Type = FunktionsType.None Then
                            _Type = FunktionsType.None
                        End If
                        Dim fb As New FunktionsButton(_Type, CType(dr("Text"), String), String.Empty, True, Konten, CType(dr("Flag"), Integer))
                        fb.ID = CType(dr("ID"), Long)
                        fb.UserDataDecimalValue = CType(dr("DecimalValue"), Decimal)
                        fb.UserDataLongValue = CType(dr("LongValue"), Long)
                        fb.ButtonIndex = CType(dr("ButtonIndex"), Integer)
                        fb.Flag = CType(dr("Flag"), Integer)
                        result.Add(fb)
                    Next
                Else
                    If Einstellungen.ADMOfflineModus = False Then
                        result = CreateFunktionsButtons(Konten, False)

                        Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                            For Each button As IFunktionsButton In result
                                FunktionsButtonSpeichern(button, DB, Transaction)
                            Next
                            Transaction.Commit()
                        End Using

                    End If
                End If

                If Einstellungen.ADMOfflineModus = False Then
                    ' The whole list is saved again, not only the appended buttons. Buttons
                    ' inserted by the seeding step already carry their new IDs, so they are
                    ' updated rather than inserted twice.
                    If result.Where(Function(b) b.Flag > 0).Count = 0 Then
                        Dim flagButtons As List(Of IFunktionsButton) = CreateFunktionsButtons(Konten, True)
                        For Each button As IFunktionsButton In flagButtons
                            result.Add(button)
                        Next

                        Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                            For Each button As IFunktionsButton In result
                                FunktionsButtonSpeichern(button, DB, Transaction)
                            Next
                            Transaction.Commit()
                        End Using
                    End If
                End If
                Return result
            End Using

        End Function

        ''' <summary>
        ''' Maps each FunktionsType to the integer stored in the Funktion column, used for both
        ''' reading and writing. Changing a number changes how existing rows are interpreted.
        ''' </summary>
        Private Shared Function GetFunktionstypeMapping() As Dictionary(Of FunktionsType, Integer)
            Dim result As New Dictionary(Of FunktionsType, Integer)
            result.Add(FunktionsType.None, 0)
            result.Add(FunktionsType.PositionsRabattProzent, 1)
            result.Add(FunktionsType.PositionsRabattBetrag, 2)
            result.Add(FunktionsType.GesamtRabattProzent, 3)
            result.Add(FunktionsType.GesamtRabattBetrag, 4)
            result.Add(FunktionsType.MWSt, 5)
            result.Add(FunktionsType.KontoWaehlen, 6)
            result.Add(FunktionsType.MobilerScanner, 7)
            result.Add(FunktionsType.Mengenberechnung, 8)
            result.Add(FunktionsType.StandardAbschluss, 9)
            Return result
        End Function

        ''' <summary>
        ''' Saves one function button in its own connection and transaction.
        ''' </summary>
        Public Shared Sub FunktionsButtonSpeichern(FunktionsButton As IFunktionsButton)
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    FunktionsButtonSpeichern(FunktionsButton, DB, Transaction)
                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves all given buttons in one transaction. An exception on any button leaves Commit
        ''' unreached, and the transaction is disposed without committing.
        ''' </summary>
        Public Shared Sub FunktionsButtonsSpeichern(FunktionsButtons As IEnumerable(Of IFunktionsButton))
            Using DB As DatabaseConnection32 = DatabaseConnection32.CreateDataAccess
                Using Transaction As IDbTransaction = DB.DBConnection.BeginTransaction()
                    For Each Btn As IFunktionsButton In FunktionsButtons
                        FunktionsButtonSpeichern(Btn, DB, Transaction)
                    Next
                    Transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts (ID 0) or updates one POSUserButtons row in the caller's transaction, then
        ''' copies the ID found in the row after UpdateData into the button. A nonzero ID whose row
        ''' no longer exists makes dt.Rows(0) throw.
        ''' </summary>
        Public Shared Sub FunktionsButtonSpeichern(FunktionsButton As IFunktionsButton, DB As DatabaseConnection32, Transaction As IDbTransaction)
            Dim dt As DataTable = DB.GetDataTableFunktionsButtons(String.Format("SELECT * FROM POSUserButtons WHERE ID = {0}", FunktionsButton.ID), Transaction)
            Dim r As DataRow = Nothing
            If FunktionsButton.ID = 0 Then
                r = dt.NewRow
                r("ID") = 0
            Else
                r = dt.Rows(0)
            End If


            ' Indexing the dictionary throws KeyNotFoundException for a type that has no entry in
            ' the mapping.
            r("Funktion") = GetFunktionstypeMapping()(FunktionsButton.Type)
            ' Missing optional values are stored as 0, so reading the row back gives 0 rather than
            ' no value.
            If FunktionsButton.UserDataDecimalValue.HasValue Then
                r("DecimalValue") = FunktionsButton.UserDataDecimalValue.Value
            Else
                r("DecimalValue") = 0D
            End If
            If FunktionsButton.UserDataLongValue.HasValue Then
                r("LongValue") = FunktionsButton.UserDataLongValue.Value
            Else
                r("LongValue") = 0
            End If
            r("Text") = FunktionsButton.HeaderText
            r("ButtonIndex") = FunktionsButton.ButtonIndex
            r("Flag") = FunktionsButton.Flag

            If FunktionsButton.ID = 0 Then
                dt.Rows.Add(r)
            End If

            DB.UpdateData(dt, Transaction)
            ' Only a new button takes the ID from the row; this ID lets a later save update the
            ' same row instead of inserting another.
            If FunktionsButton.ID = 0 Then
                FunktionsButton.ID = CType(r("ID"), Long)
            End If
        End Sub

#End Region

    End Class

End Namespace

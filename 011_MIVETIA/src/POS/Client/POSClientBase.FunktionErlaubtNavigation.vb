' Decides whether each touch function button is enabled for the register's current state, and
' moves through the visible navigation buttons and a stack of navigation levels below the selected
' one. FunktionErlaubt checks its rule blocks in a fixed order, and the first block that returns
' settles the answer, so an earlier rule overrides every later one. The AktuellerNavigationsButton
' setter resets the level stack to one root level built from the new button. The
' SelectedNavigationsEbene setter trims the stack down to the chosen level and refreshes the
' product area. The previous/next methods only act through these two setters, so the stack, the
' selection and the change notifications stay in step.
Namespace POS.Client
    Partial Public MustInherit Class POSClientBase
        Inherits ClientBase

        ''' <summary>
        ''' List returned unchanged by BenutzerFunktionsButtons.
        ''' </summary>
        Private _objBenutzerFunktionsButtons As List(Of Touch.IFunktionsButton)
        ''' <summary>
        ''' Backing field of AktuellerNavigationsButton; Nothing means no navigation button is
        ''' selected.
        ''' </summary>
        Private _objAktuellerNavigationsButton As Touch.INavigationsButton
        ''' <summary>
        ''' Stack of navigation levels: the first entry is the root level created from the current
        ''' navigation button, deeper levels follow, and the selected level is kept as the last
        ''' entry.
        ''' </summary>
        Private _objNavigationsEbeneItems As ObjectModel.ObservableCollection(Of Touch.INavigationsEbene)
        ''' <summary>
        ''' Backing field of SelectedNavigationsEbene; when it is set to a level that is in the
        ''' stack, that level ends up as the stack's last entry.
        ''' </summary>
        Private _objSelectedNavigationsEbene As Touch.INavigationsEbene
        ''' <summary>
        ''' Read by the BonAbbruch rule during a customer repeat: while True, that rule refuses to
        ''' cancel the receipt.
        ''' </summary>
        Private _booBankomatZahlungenHasChanges As Boolean

        ''' <summary>
        ''' Rules run in this order: seller rights, then (outside admin mode) receipt editing, day
        ''' closing, customer repeat and the kind of the current position, then the closing
        ''' whitelist, the admin-mode blocklist, the park dialog and finally the per-type rules. A
        ''' type that no block refuses is enabled. Example: with Belegbearbeitung_erlaubt False and
        ''' no seller rule matching, BonParken returns False at the first Select and no later rule
        ''' is looked at.
        ''' </summary>
        Public Function FunktionErlaubt(Button As Touch.IFunktionsButton) As Boolean
            ' Wenn Verkäufer momentan im Admin-Modus, werden Button-Buchungen durch User-Rechte beeinflusst
            If Not Verkaeufer Is Nothing Then
                ' Seller rights apply only when a seller is set. Each branch here fires only when
                ' the right is off, so the returned flag is False, while a granted right falls
                ' through to the later rules.
                If Button.Type = Touch.FunktionsType.KassenEinstellungen AndAlso Not Verkaeufer.Einstellungen.EinstellungenEnabled Then
                    Return Verkaeufer.Einstellungen.EinstellungenEnabled
                ElseIf Button.Type = Touch.FunktionsType.AdminSettings AndAlso Not Verkaeufer.Einstellungen.KonfigmodusEnabled Then
                    Return Verkaeufer.Einstellungen.KonfigmodusEnabled
                ElseIf Button.Type = Touch.FunktionsType.SettingsDropDown Then
                    ' The settings drop-down is the only type this block settles either way; the
                    ' result of GetSettingsDropDownEnabled skips every later rule.
                    Return GetSettingsDropDownEnabled()
                ElseIf Button.Type = Touch.FunktionsType.LadeOeffnen AndAlso Not Verkaeufer.Einstellungen.KassenladeEnabled Then
                    Return Verkaeufer.Einstellungen.KassenladeEnabled
                ElseIf Button.Type = Touch.FunktionsType.LieferscheineAuswaehlen AndAlso Not Verkaeufer.Einstellungen.LieferscheineEnabled Then
                    Return Verkaeufer.Einstellungen.LieferscheineEnabled
                ElseIf Button.Type = Touch.FunktionsType.KassierWechsel Then
                    ' With POSDeviceSettings equal to 2, switching cashier is refused; any other
                    ' value leaves the decision to the later rules.
                    If EinstellungenKassa.POSDeviceSettings = 2 Then
                        Return False
                    End If
                ElseIf Button.Type = Touch.FunktionsType.Wertgutschein AndAlso Not Verkaeufer.Einstellungen.AusgabeWertgutscheinErlaubt Then
                    Return Verkaeufer.Einstellungen.AusgabeWertgutscheinErlaubt
                ElseIf Button.Type = Touch.FunktionsType.Wechselgeld AndAlso Not Verkaeufer.Einstellungen.WechselgeldEingabeErlaubt Then
                    Return Verkaeufer.Einstellungen.WechselgeldEingabeErlaubt
                ElseIf Button.Type = Touch.FunktionsType.BareinlageBarentnahme AndAlso Not Verkaeufer.Einstellungen.BarEinlagenAusgaben Then
                    Return Verkaeufer.Einstellungen.BarEinlagenAusgaben
                End If
            End If

            ' ----- Funktions-Buttons bedingt abhängig vom im Kassen-Fenster vorhandenen Beleg (eigentlich nur, bis der erste Artikel erfasst wurde) -----
            If AdminModus = False Then
                ' Wenn die Belegbearbeitung gerade nicht möglich ist, sind nur bestimmte Standardfunktionen möglich
                If Belegbearbeitung_erlaubt = False Then
                    ' While receipt editing is not allowed, this Select answers every button type,
                    ' so no later block is reached outside admin mode.
                    Select Case Button.Type
                        Case Touch.FunktionsType.BonAbschlussFertigstellen, Touch.FunktionsType.BonAbschlussZweitschrift, Touch.FunktionsType.BonAbbruch, Touch.FunktionsType.NeuerBarverkauf
                            Return True
                        Case Else
                            Return False
                    End Select
                End If

                ' ----- Wenn der Tag abgeschlossen wurde, sind nur noch bestimmte Funktionen möglich -----
                If TagAbgeschlossen = True Then
                    ' After the day is closed only this whitelist stays enabled, and every other
                    ' type is refused without further checks.
                    Select Case Button.Type
                        Case Touch.FunktionsType.NeuerBarverkauf, Touch.FunktionsType.BonWiederholen, Touch.FunktionsType.KassierWechsel _
                            , Touch.FunktionsType.KassenEinstellungen, Touch.FunktionsType.BonAbschlussFertigstellen, Touch.FunktionsType.BonAbschlussZweitschrift, Touch.FunktionsType.Nullbeleg _
                            , Touch.FunktionsType.AdminSettings, Touch.FunktionsType.FensterSchliessenDropDown, Touch.FunktionsType.FensterSchliessen, Touch.FunktionsType.ProgrammBeenden _
                            , Touch.FunktionsType.KassaSperre, Touch.FunktionsType.BonAbbruch
                            Return True
                        Case Else
                            Return False
                    End Select
                End If

                ' ----- Wenn Kunde-Wiederholung aktiv, dann wird alles gesperrt außer die üblichen Ausgaben (abschließen, Wiederholen auf null etc) -----
                If Not Beleg Is Nothing AndAlso Beleg.Wiederholen = True Then
                    ' During a customer repeat this Select settles every type; only BonAbbruch
                    ' depends on further state.
                    Select Case Button.Type
                        Case Touch.FunktionsType.ZeichenLoeschen, Touch.FunktionsType.EingabeLoeschen, Touch.FunktionsType.EingabeBestaetigen _
                            , Touch.FunktionsType.ZahlungenZuruecksetzen, Touch.FunktionsType.KassierWechsel, Touch.FunktionsType.NeuerBarverkauf, Touch.FunktionsType.BonAbschlussFertigstellen, Touch.FunktionsType.BonAbschlussZweitschrift, Touch.FunktionsType.ProgrammBeenden, Touch.FunktionsType.FensterSchliessen
                            Return True
                        Case Touch.FunktionsType.BonAbbruch
                            ' Der Bon-Abbruch Button bleibt auch erlaubt, wenn die Kunden-Wiederholbestimmungen noch nicht erfüllt sind
                            ' --> UI ist dafür zuständig, dass der Button hierfür ein "1" als Sortierzahl verwendet

                            ' Bei BankOMat-Zahlungen wird der Abbruch mit 1.Button-Block angeboten, wenn Beleg speicheirt wurde und noch nicht final beendet wurde
                            If Me._booBankomatZahlungenHasChanges Then
                                Return False
                            End If

                            Return True

                        Case Else
                            Return False
                    End Select
                End If

                ' ----- Geparkte Bons erzeugen ein anderes Buttonbild; Momentan wird nur Preis-/Zahlung ermöglicht -----
                If Not AktuellePosition Is Nothing AndAlso AktuellePosition.GeparktePosition = True Then
                    ' For a parked position the listed entry and edit functions are refused;
                    ' unlisted types fall through to the later checks rather than being enabled
                    ' here.
                    Select Case Button.Type
                        Case Touch.FunktionsType.ProduktEingeben, Touch.FunktionsType.MengeEingeben, Touch.FunktionsType.PreisEingeben, Touch.FunktionsType.TextEingeben _
                            , Touch.FunktionsType.KeyboardAnzeigen, Touch.FunktionsType.ZeichenLoeschen, Touch.FunktionsType.EingabeLoeschen, Touch.FunktionsType.EingabeBestaetigen, Touch.FunktionsType.PositionsRabattBetrag _
                            , Touch.FunktionsType.PositionsRabattProzent, Touch.FunktionsType.MWSt, Touch.FunktionsType.KontoWaehlen _
                            , Touch.FunktionsType.PositionBearbeiten, Touch.FunktionsType.PositionLoeschen, Touch.FunktionsType.PositionKopieren, Touch.FunktionsType.Preisabfrage

                            Return False
                    End Select
                End If

                ' A delivery-note position keeps its product, quantity and text, while price and
                ' position discount depend on the register settings.
                If Not AktuellePosition Is Nothing AndAlso AktuellePosition.LieferscheinPosition = True Then
                    Select Case Button.Type
                        Case Touch.FunktionsType.ProduktEingeben, Touch.FunktionsType.MengeEingeben, Touch.FunktionsType.TextEingeben _
                                , Touch.FunktionsType.KeyboardAnzeigen, Touch.FunktionsType.ZeichenLoeschen, Touch.FunktionsType.EingabeLoeschen _
                                , Touch.FunktionsType.PositionBearbeiten, Touch.FunktionsType.PositionLoeschen, Touch.FunktionsType.PositionKopieren, Touch.FunktionsType.Preisabfrage
                            Return False
                        Case Touch.FunktionsType.PreisEingeben
                            If EinstellungenKassa.EinstellungenPreise.PreiskorrekturErlaubt = True Then
                                Return True
                            End If

                            Return False
                        Case Touch.FunktionsType.PositionsRabattBetrag, Touch.FunktionsType.PositionsRabattProzent
                            If EinstellungenKassa.PositionsRabattErlaubt = True Then
                                Return True
                            End If

                            Return False
                        Case Touch.FunktionsType.EingabeBestaetigen
                            ' EingabeBestaetigen is refused only when neither price correction nor
                            ' position discount is allowed; otherwise it falls through to the
                            ' later rules.
                            If EinstellungenKassa.EinstellungenPreise.PreiskorrekturErlaubt = True OrElse EinstellungenKassa.PositionsRabattErlaubt = True Then

                            Else
                                Return False
                            End If
                        Case Touch.FunktionsType.MWSt, Touch.FunktionsType.TABLETKontoWaehlen, Touch.FunktionsType.KontoWaehlen
                            ' Tax rate and revenue account follow ErloesekontoKorrigierbar only
                            ' for a position that has a product; ProduktID 0 falls through.
                            If AktuellePosition.ProduktID <> 0 Then
                                Return EinstellungenKassa.ErloesekontoKorrigierbar
                            End If
                    End Select
                End If

                ' Wenn eine Text-Position aktuell ausgewählt ist, sind Menge und Preis gesperrt
                If Not AktuellePosition Is Nothing AndAlso AktuellePosition.NurText Then
                    ' A text-only position has no quantity, price, discount, tax or account to
                    ' set, so these types are refused; other types continue.
                    Select Case Button.Type
                        Case Touch.FunktionsType.ProduktEingeben, Touch.FunktionsType.MengeEingeben, Touch.FunktionsType.PreisEingeben _
                                , Touch.FunktionsType.PositionsRabattBetrag, Touch.FunktionsType.PositionsRabattProzent, Touch.FunktionsType.MWSt, Touch.FunktionsType.KontoWaehlen
                            Return False
                    End Select
                End If
            End If

            ' ----- Im Abschluss gibt es nur eine bestimmte Liste von Buttons -----
            If Abschluss Then
                ' While the receipt is being closed, only the types matched here can be enabled
                ' and Case Else refuses the rest, so the admin and park rules below are never
                ' reached in this state, in admin mode too.
                Select Case Button.Type
                    Case Touch.FunktionsType.Zahlungsmittel _
                            , Touch.FunktionsType.NeuerBarverkauf, Touch.FunktionsType.BonAbschlussFertigstellen, Touch.FunktionsType.BonAbschlussZweitschrift _
                            , Touch.FunktionsType.EingabeBestaetigen, Touch.FunktionsType.EingabeLoeschen, Touch.FunktionsType.ZeichenLoeschen _
                            , Touch.FunktionsType.ZurueckBonSplitten
                        Return True
                    Case Touch.FunktionsType.ZahlungenZuruecksetzen
                        ' Change-back and open-amount entries do not count as payments to reset.
                        ' Example: payment data holding only a Retourgeld and an OffenerBetrag
                        ' entry counts 0 and disables the button; one entry of any other type
                        ' enables it.
                        If Me.Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType <> Touch.ZahlungsmittelType.Retourgeld And z.ZahlungsmittelType <> Touch.ZahlungsmittelType.OffenerBetrag).Count = 0 Then
                            Return False
                        End If

                        Return True
                    Case Touch.FunktionsType.BonAbschlussAbbrechen
                        ' Abbruch gesperrt, wenn noch Zahlungen mittels Bankomat abgewickelt wurden
                        If BankomatZahlungVorhanden Then
                            Return False
                        End If

                        Return True
                    Case Touch.FunktionsType.GesamtRabattBetrag, Touch.FunktionsType.GesamtRabattProzent
                        ' During closing, total discount is offered only in portrait tablet mode
                        ' and then follows GesamtRabattErlaubt.
                        If EinstellungenKassa.TabletModusHochformat Then
                            Return EinstellungenKassa.GesamtRabattErlaubt
                        Else
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            End If

            ' ----- Im Admin-Modus werden bestimmte Buttons deaktiviert -----
            If AdminModus = True Then
                ' In admin mode user-defined buttons are enabled before the park dialog and the
                ' per-type rules are consulted.
                If Button.BenutzerDefiniert Then
                    Return True
                Else
                    ' Built-in buttons listed here are disabled in admin mode; all other types
                    ' continue to the park-dialog and per-type checks.
                    Select Case Button.Type
                        Case Touch.FunktionsType.EingabeBestaetigen, Touch.FunktionsType.GesamtRabattBetrag, Touch.FunktionsType.GesamtRabattProzent, Touch.FunktionsType.BonAbschluss _
                        , Touch.FunktionsType.BonAbbruch, Touch.FunktionsType.BonParken, Touch.FunktionsType.GeparktenBonAufnehmen, Touch.FunktionsType.BonWiederholen, Touch.FunktionsType.KassierWechsel _
                        , Touch.FunktionsType.KassenEinstellungen, Touch.FunktionsType.KeyboardAnzeigenAbschlussBereich, Touch.FunktionsType.Kontaktsuche _
                        , Touch.FunktionsType.LieferscheineAuswaehlen, Touch.FunktionsType.KundenNotiz, Touch.FunktionsType.KassaSperre, Touch.FunktionsType.BareinlageBarentnahme _
                        , Touch.FunktionsType.Wertgutschein, Touch.FunktionsType.Wechselgeld, Touch.FunktionsType.Nullbeleg, Touch.FunktionsType.ProduktDetailSuche
                            Return False
                    End Select
                End If
            End If

            ' ----- Wenn der Park-Dialog aktuell angezeigt ist, sind bestimmte Buttons deaktiviert ("anzeigen" davon ausgehend, dass main-Button ansonsten aktuell deaktiviert sein wird) -----
            If Me.ParkFunktion.FensterAnzeigen = True Or Me.ParkFunktion.UmparkenAnzeigen = True Then
                ' While the park or re-park dialog is shown, the closing and cancel types in the
                ' first Case pass unchanged to the per-type rules. Position discount and tax stay
                ' possible only in portrait tablet mode, and the third group is refused.
                Select Case Button.Type
                    ' --> Bonabschluss ist vom UI gesperrt (Main-Button); wenn aber bei einem Park-Einsatz (Beleg enthält mehr als eine Position) erlaubt der Button den BOn-Abschluss (bzw. zurück zu den Anfangs-Beträgen...)
                    Case Touch.FunktionsType.BonAbschlussAbbrechen, Touch.FunktionsType.BonAbschlussFertigstellen, Touch.FunktionsType.BonAbschlussZweitschrift, Touch.FunktionsType.BonAbschluss, Touch.FunktionsType.StandardAbschluss, Touch.FunktionsType.BonAbbruch, Touch.FunktionsType.NeuerBarverkauf

                    Case Touch.FunktionsType.PositionsRabattBetrag, Touch.FunktionsType.PositionsRabattProzent
                        If Not EinstellungenKassa.TabletModusHochformat Then
                            Return False
                        End If
                    Case Touch.FunktionsType.KontoWaehlen, Touch.FunktionsType.GesamtRabattBetrag, Touch.FunktionsType.GesamtRabattProzent, Touch.FunktionsType.MobilerScanner, Touch.FunktionsType.Mengenberechnung, Touch.FunktionsType.BonParken, Touch.FunktionsType.GeparktenBonAufnehmen, Touch.FunktionsType.BonWiederholen _
                        , Touch.FunktionsType.LieferscheineAuswaehlen
                        Return False
                    Case Touch.FunktionsType.MWSt
                        If Not EinstellungenKassa.TabletModusHochformat Then
                            Return False
                        End If
                End Select
            End If

            ' Several per-type rules depend on the position count. Example: with Positionen.Count
            ' 1, StandardAbschluss and BonAbschluss give False while Wertgutschein,
            ' BonWiederholen, KassenEinstellungen and Nullbeleg give True; with Count 3 it is the
            ' other way round.
            If Button.Type = Touch.FunktionsType.PositionsRabattBetrag Or Button.Type = Touch.FunktionsType.PositionsRabattProzent Then
                Return EinstellungenKassa.PositionsRabattErlaubt
            ElseIf Button.Type = Touch.FunktionsType.GesamtRabattBetrag Or Button.Type = Touch.FunktionsType.GesamtRabattProzent Then
                Return EinstellungenKassa.GesamtRabattErlaubt
            ElseIf Button.Type = Touch.FunktionsType.PreisEingeben Then
                ' A price can always be entered for a new placeholder or a position without a
                ' price; changing an existing price needs PreiskorrekturErlaubt.
                If AktuellePosition.PlatzhalterNeu Or Not AktuellePosition.PreisVorhanden Then
                    Return True
                Else
                    Return EinstellungenKassa.EinstellungenPreise.PreiskorrekturErlaubt
                End If
            ElseIf Button.Type = Touch.FunktionsType.StandardAbschluss OrElse Button.Type = Touch.FunktionsType.BonAbschluss Then
                Return Beleg.Positionen.Count > 1
            ElseIf Button.Type = Touch.FunktionsType.Wertgutschein Then
                Return Beleg.Positionen.Count <= 1
            ElseIf Button.Type = Touch.FunktionsType.BonAbbruch AndAlso (Kunde IsNot Nothing Or Beleg.Positionen.Count > 1) Then
                Return True
            ElseIf Button.Type = Touch.FunktionsType.BonWiederholen Then
                Return Beleg.Positionen.Count <= 1
            ElseIf Button.Type = Touch.FunktionsType.LieferscheineAuswaehlen Then
                ' On a basic register delivery notes are not offered at all; otherwise they are
                ' offered only while the receipt has at most one position.
                If BasicKassa Then
                    Return False
                Else
                    Return Beleg.Positionen.Count <= 1
                End If
            ElseIf Button.Type = Touch.FunktionsType.BonParken Then
                ' Parking is refused for a receipt made from a delivery note. Like picking up a
                ' parked receipt, it is also refused while a resumed receipt is open.
                If Bon_aus_Lieferschein Then
                    Return False
                Else
                    Return Not Wiederaufnahme
                End If
            ElseIf Button.Type = Touch.FunktionsType.GeparktenBonAufnehmen Then
                Return Not Wiederaufnahme
            ElseIf Button.Type = Touch.FunktionsType.KassierWechsel Then
                ' Switching cashier and opening admin settings both require the register not to be
                ' in ADM offline mode.
                Return Not EinstellungenKassa.ADMOfflineModus
            ElseIf Button.Type = Touch.FunktionsType.AdminSettings Then
                Return Not EinstellungenKassa.ADMOfflineModus
            ElseIf Button.Type = Touch.FunktionsType.KassenEinstellungen Then
                Return Beleg.Positionen.Count <= 1
            ElseIf Button.Type = Touch.FunktionsType.Nullbeleg Then
                Return Beleg.Positionen.Count <= 1
            ElseIf Button.Type = Touch.FunktionsType.KundenNotiz AndAlso Kunde Is Nothing Then
                ' The customer note needs a customer; with a customer set, the type reaches the
                ' Else branch and ends up enabled.
                Return False
            ElseIf Button.Type = Touch.FunktionsType.Kontaktsuche AndAlso (Bon_aus_Lieferschein Or Bon_Wiederholung) Then
                ' Contact search is refused for receipts from a delivery note or a repeat; in
                ' every other case it reaches the Else branch.
                Return False
            Else
                ' fixt BUG: neuer Warg Button funktioniert nicht. Grund: PLatzhalterNeu nach Umbuchen nicht aktualisiert.
                If Not AktuellePosition Is Nothing Then
                    ' For a new placeholder, tax and account can always be chosen, while delete
                    ' and copy are refused when the position directly before it is parked.
                    If AktuellePosition.PlatzhalterNeu = True Then
                        Select Case Button.Type
                            Case Touch.FunktionsType.MWSt, Touch.FunktionsType.KontoWaehlen
                                Return True

                            Case Touch.FunktionsType.PositionLoeschen, Touch.FunktionsType.PositionKopieren
                                ' GetVorPosition gives Nothing for the first position or an
                                ' unknown one, and the parked check is then skipped.
                                Dim objVorPosition As Touch.IPOSPosition = GetVorPosition(AktuellePosition)

                                If Not objVorPosition Is Nothing Then
                                    If objVorPosition.GeparktePosition = True Then
                                        Return False
                                    End If
                                End If
                        End Select
                    Else
                        Select Case Button.Type
                            Case Touch.FunktionsType.MWSt, Touch.FunktionsType.KontoWaehlen, Touch.FunktionsType.TABLETKontoWaehlen
                                ' On an existing position with a product, tax and account follow
                                ' ErloesekontoKorrigierbar; ProduktID 0 leaves them enabled.
                                If AktuellePosition.ProduktID <> 0 Then
                                    Return EinstellungenKassa.ErloesekontoKorrigierbar
                                End If
                        End Select
                    End If
                End If

                ' The mobile scanner button mirrors the MobilerScanner property; every other type
                ' that reaches this point is enabled.
                If Button.Type = Touch.FunktionsType.MobilerScanner Then
                    Return MobilerScanner
                Else
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Gibt die vorherige Position zurück
        ''' </summary>
        Private Function GetVorPosition(Position As Touch.IPOSPosition) As Touch.IPOSPosition
            ' Looks the position up with IndexOf in Beleg.Positionen and takes the entry before
            ' it. Index 0 (first position), -1 (not contained) or a missing receipt give Nothing.
            ' Example: for positions [P1, P2, P3] and Position P3, the index is 2 and P2 is
            ' returned.
            Dim vorPosition As Touch.IPOSPosition = Nothing

            If Not Me.Beleg Is Nothing Then
                Dim indexAktuellePosition As Integer = Me.Beleg.Positionen.IndexOf(Position)

                If indexAktuellePosition > 0 Then
                    vorPosition = Me.Beleg.Positionen(indexAktuellePosition - 1)
                End If
            End If

            Return vorPosition
        End Function

#Region "Zustände und Variablen"
        Public ReadOnly Property BenutzerFunktionsButtons As List(Of Touch.IFunktionsButton)
            Get
                Return _objBenutzerFunktionsButtons
            End Get
        End Property

        Public ReadOnly Property NavigationsButtons As Touch.INavigationsButtonsCollection
            Get
                ' Returns the collection held in _objNavigationsButtons, hidden buttons included;
                ' VisibleNavigationsButtons filters it.
                Return _objNavigationsButtons
            End Get
        End Property

        Private ReadOnly Property VisibleNavigationsButtons As List(Of Touch.INavigationsButton)
            Get
                ' Each read filters again and returns a new list, so indexes from separate reads
                ' only match while visibility stays unchanged.
                Return Me.NavigationsButtons.Where(Function(n) n.Visible).ToList
            End Get
        End Property

        Public Property AktuellerNavigationsButton As Touch.INavigationsButton
            Get
                Return _objAktuellerNavigationsButton
            End Get
            Set(value As Touch.INavigationsButton)
                ' Only a different button triggers the reset. The stack is cleared, gets one root
                ' level built from the new button, and that level is selected so the product area
                ' follows. The change event fires only after the stack and the selection are
                ' updated.
                If _objAktuellerNavigationsButton IsNot value Then
                    _objAktuellerNavigationsButton = value
                    OnPropertyChanged("AktuellerNavigationsButton")

                    Me.NavigationsEbeneItems.Clear()

                    If _objAktuellerNavigationsButton IsNot Nothing Then
                        ' The new level is a fresh object that never equals the old selection, so
                        ' the selection setter always runs and refreshes the products.
                        Me.NavigationsEbeneItems.Add(New Touch.NavigationsEbene(_objAktuellerNavigationsButton))
                        Me.SelectedNavigationsEbene = Me.NavigationsEbeneItems.First
                    Else
                        ' Clearing the button also clears the selection; that setter then skips
                        ' trimming but still refreshes the products and admin buttons.
                        Me.SelectedNavigationsEbene = Nothing
                    End If

                    RaiseEvent AktuellerNavigationsButtonChanged(Me, New EventArgs)
                End If
            End Set
        End Property

        Public Event AktuellerNavigationsButtonChanged As EventHandler(Of EventArgs)

        Public Sub SelectPreviousNavigationsButton()
            ' Needs at least one visible button, since First throws on an empty list. On the first
            ' visible button the call does nothing; there is no wrap-around to the end.
            If Me.AktuellerNavigationsButton Is Nothing Then
                ' >> Gebe immer den ersten Wert zurück (meist BONS)
                Me.AktuellerNavigationsButton = Me.VisibleNavigationsButtons.First

            ElseIf Me.VisibleNavigationsButtons.First IsNot Me.AktuellerNavigationsButton Then
                ' Each access to VisibleNavigationsButtons builds a new filtered list, so one list
                ' is taken and the index is read from it. A current button that is no longer
                ' visible selects the last visible button.
                Dim lstVisible As List(Of Touch.INavigationsButton) = Me.VisibleNavigationsButtons
                Dim intIndex As Integer = lstVisible.IndexOf(Me.AktuellerNavigationsButton)
                If intIndex < 0 Then
                    intIndex = lstVisible.Count
                End If
                ' Example: with visible [A, B, C] and C current, the index is 2 and B is selected.
                Me.AktuellerNavigationsButton = lstVisible(intIndex - 1)

            End If
        End Sub

        Public Sub SelectNextNavigationsButton()
            ' With no selection the last visible button is chosen; on the last visible button
            ' nothing changes and there is no wrap-around.
            If Me.AktuellerNavigationsButton Is Nothing Then
                ' >> Gebe immer den letzten Wert zurück
                Me.AktuellerNavigationsButton = Me.VisibleNavigationsButtons.Last

            ElseIf Me.VisibleNavigationsButtons.Last IsNot Me.AktuellerNavigationsButton Then
                ' Example: with visible [A, B, C] and A current, the index is 0 and B is selected;
                ' a current button that is no longer visible gives -1 and so selects the first
                ' visible button.
                Me.AktuellerNavigationsButton = Me.VisibleNavigationsButtons(Me.VisibleNavigationsButtons.IndexOf(Me.AktuellerNavigationsButton) + 1)

            End If
        End Sub

        ''' <summary>
        ''' Bound list of levels; within this file it is only changed by the two setters, which keep
        ''' the selected level on top.
        ''' </summary>
        Public ReadOnly Property NavigationsEbeneItems As ObjectModel.ObservableCollection(Of Touch.INavigationsEbene)
            Get
                Return _objNavigationsEbeneItems
            End Get
        End Property

        Public Property SelectedNavigationsEbene As Touch.INavigationsEbene
            Get
                Return _objSelectedNavigationsEbene
            End Get
            Set(value As Touch.INavigationsEbene)
                ' Assigning the same instance is ignored, so the notifications and refreshes below
                ' run once per actual change.
                If _objSelectedNavigationsEbene IsNot value Then
                    _objSelectedNavigationsEbene = value
                    OnPropertyChanged("SelectedNavigationsEbene")

                    If value IsNot Nothing Then
                        ' Removes levels from the top until the new value is the last entry, so
                        ' going back discards the deeper levels. Example: [Root, WG1, WG2] with
                        ' value Root removes WG2, then WG1. A value that is not in the stack
                        ' empties it.
                        Do While Me.NavigationsEbeneItems.Count > 0
                            If Me.NavigationsEbeneItems.Last Is value Then
                                Exit Do
                            End If

                            Me.NavigationsEbeneItems.Remove(Me.NavigationsEbeneItems.Last)
                        Loop
                    End If

                    ' Hides the search keyboard when the new level is not a product search. For a
                    ' Nothing value the nullable comparison yields Nothing, which If treats as
                    ' False, so the keyboard is left as it is.
                    If value?.Type <> Touch.NavigationsEbeneType.ProduktSuche AndAlso Me.KeyboardAnzeigenSuche Then
                        Me.KeyboardAnzeigenSuche = False
                    End If

                    ' The product area, the admin product buttons and search visibility all depend
                    ' on the selected level, so they are refreshed after the stack has been
                    ' trimmed.
                    ProduktAuswahlAktualisieren()
                    CheckAdminModusProduktbuttons()
                    OnPropertyChanged("NavigationsEbeneSucheVisible")
                End If
            End Set
        End Property

        Public Sub SelectPreviousNavigationsEbene()
            ' Going back from the root level deselects the navigation button, which also empties
            ' the stack. From a deeper level, the level below is selected and the setter discards
            ' the ones above it. With nothing selected nothing happens.
            If Not Me.SelectedNavigationsEbene Is Nothing Then
                If Me.SelectedNavigationsEbene Is Me.NavigationsEbeneItems.First Then
                    Me.AktuellerNavigationsButton = Nothing
                Else
                    Me.SelectedNavigationsEbene = Me.NavigationsEbeneItems(Me.NavigationsEbeneItems.IndexOf(Me.SelectedNavigationsEbene) - 1)
                End If
            End If
        End Sub

        Public ReadOnly Property NavigationsEbeneSucheVisible As Boolean
            Get
                ' Search is shown only for a Warengruppe level, whether it was reached through a
                ' product button or a navigation button; with no selection the ?. comparisons
                ' yield Nothing and the result is False.
                If (Me.SelectedNavigationsEbene?.Type = Touch.NavigationsEbeneType.ProduktButton AndAlso Me.SelectedNavigationsEbene?.ProduktButton.Type = Touch.ProduktButtonType.Warengruppe) OrElse
                   (Me.SelectedNavigationsEbene?.Type = Touch.NavigationsEbeneType.NavigationsButton AndAlso Me.SelectedNavigationsEbene?.NavigationsButton.Type = Touch.NavigationsButtonType.Warengruppe) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

    End Class
End Namespace

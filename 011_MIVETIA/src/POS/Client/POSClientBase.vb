' Builds the point-of-sale client's catalogue of function buttons and looks buttons up by function
' type, optionally restricted to the tablet entries. It also holds the checks run before parking a
' receipt or changing a position's quantity, computes the cash paid out for a receipt, and reports
' when closing a receipt is not possible. All of this works on state shared across the class: the
' button list, the current receipt in Beleg, the register settings and the IsBusy and Abschluss
' flags. The button list must already exist when FunktionsButtonsInitialisieren runs, because that
' method only adds to it.
Imports MIVETIA.POS.Touch

Namespace POS.Client

    Partial Public MustInherit Class POSClientBase
        Inherits ClientBase

#Region "Funktionsbutton-Liste"

        ''' <summary>
        ''' Holds every registered button in the order it was added. A function type can occur more
        ''' than once, for example once for the desktop layout and once with a trailing True in a
        ''' TABLET group, so lookups depend on this order.
        ''' </summary>
        Private _objFunktionsButtons As List(Of IFunktionsButton)

        ''' <summary>
        ''' Appends every button definition in a fixed order. The one-argument GetFunktionsButton
        ''' returns the first match, so for types added twice, such as PositionLoeschen,
        ''' FensterSchliessen or ProgrammBeenden, it finds the earlier desktop entry. Running this
        ''' method a second time on the same list would add every entry again, but lookups would
        ''' still return the first copies.
        ''' </summary>
        Private Sub FunktionsButtonsInitialisieren()

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Funktion, FunktionsType.ProduktEingeben, "Eingabe", "Nummer"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Funktion, FunktionsType.MengeEingeben, "Eingabe", "Menge"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Funktion, FunktionsType.PreisEingeben, "Eingabe", "Preis"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Funktion, FunktionsType.TextEingeben, "Eingabe", "Text"))
            ' KeyboardAnzeigen uses the same two captions as TextEingeben, so the two buttons can
            ' only be told apart by their type.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Funktion, FunktionsType.KeyboardAnzeigen, "Eingabe", "Text"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeLoeschen, "Eingabe", "Löschen"))
            ' Entries that pass Nothing as the second caption and a .png name as the last argument
            ' take an image in place of a second text line.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeBestaetigen, "EINGABE", "Bestätigen"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeAbbrechen, "EINGABE", "Abbrechen"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsRabatt, FunktionsType.PositionsRabattBetrag, "Pos.-Rab.", "€"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsRabatt, FunktionsType.PositionsRabattProzent, "Pos.-Rab.", "%"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.GesamtRabattBetrag, "Ges.-Rab.", "€"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.GesamtRabattProzent, "Ges.-Rab.", "%"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonAbschluss, "Bon", "Abschluss"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonParken, "PARKEN", Nothing, "BonZurueckstellen.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.GeparktenBonAufnehmen, "PARKEN", "Aufnehmen"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonWiederholen, "Bon", Nothing, "BonWiederholen.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonAbbruch, "Bon", "Abbruch"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.SettingsDropDown, "Kassa", Nothing, "Schraubenschluessel.png"))
            ' SettingsDropDown and KassenEinstellungen share the same captions and image but are
            ' separate types, so each lookup still finds its own entry.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KassenEinstellungen, "Kassa", Nothing, "Schraubenschluessel.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.AdminSettings, "Konfig", Nothing, "Zahnrad.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BareinlageBarentnahme, "Bareinlage/Barentnahme", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Wertgutschein, "Wertgutschein", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Tagesabschluss, "Tagesabschluss", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Wechselgeld, "Wechselgeld", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Nullbeleg, "Nullbeleg", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KassierWechsel, "Abmelden", "Verkäufer"))
            ' This button has an empty first caption and relies only on its image.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KeyboardAnzeigenAbschlussBereich, "", Nothing, "Keyboardzeigen.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Kontaktsuche, "Kunde", Nothing, "BonBenutzerauswahl.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.LieferscheineAuswaehlen, "Lieferscheine", "auswählen"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KundenNotiz, "Notiz", "hinzufügen"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.ProduktDetailSuche, "Suche", String.Empty))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KassaDropDown, "Kassa", "X"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.FensterSchliessenDropDown, "Schließen", "X"))
            ' These three window buttons have empty captions, unlike their tablet counterparts
            ' further down, which carry text.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.FensterAusblenden, "", ""))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.FensterSchliessen, "", ""))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.ProgrammBeenden, "", ""))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.KassaSperre, "Sperre", Nothing, "BonZurueckstellen.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.LadeOeffnen, "LADE", "Öffnen"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonAbschlussFertigstellen, "AUSDRUCK", Nothing))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonAbschlussAbbrechen, "ABSCHLUSS", "Abbrechen"))

            ' This entry is in the PositionsBearbeitung group even though it sits among the
            ' Abschluss entries, so any filtering by group puts it with the position-editing
            ' buttons.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.ZahlungenZuruecksetzen, "Zahlungen", ""))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.BonAbschlussZweitschrift, "ZWEITSCHRIFT", Nothing))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.NeuerBarverkauf, "SCHLIESSEN", "Neuer Barverkauf"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.ZurueckBonSplitten, "SPLITTEN", "Zurück zu Tisch"))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.PositionsAnzahlErhoehen, "Anzahl", "+"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.PositionsAnzahlVerringern, "Anzahl", "-"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.PositionLoeschen, "Position", Nothing, "Delete.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.AktivePositionUp, "Pos.", Nothing, "ArrowUp.png"))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.PositionsBearbeitung, FunktionsType.AktivePositionDown, "Pos.", Nothing, "ArrowDown.png"))

            ' From here on, every entry passes True as the last argument and belongs to a TABLET
            ' group. These are the entries the two-argument lookup returns when asked for tablet
            ' buttons.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETSteuerung, FunktionsType.TABLETPositionenAbrechnen, "Abrechnen", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETSteuerung, FunktionsType.TABLETPositionenErfassen, "Erfassen", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETSteuerung, FunktionsType.KassenEinstellungen, "Einstellungen", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETSteuerung, FunktionsType.FensterSchliessen, "Schließen", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETSteuerung, FunktionsType.ProgrammBeenden, "Beenden", Nothing, True))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PositionLoeschen, "X", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PositionsRabattBetrag, "R", Nothing, True))
            ' The amount and percent discount buttons both show "R", and so do the two
            ' overall-discount buttons further down, so on the tablet only the function type
            ' distinguishes them.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PositionsRabattProzent, "R", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TextEingeben, "T", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TABLETOptionenEinblenden, "O", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TABLETPositionEdit, "Edit", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PositionsAnzahlErhoehen, "+", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PositionsAnzahlVerringern, "-", Nothing, True))
            ' Both select-all and select-none show "Komplett", so the caption alone does not tell
            ' which selection will be made.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TABLETAllePosWaehlen, "Komplett", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TABLETKeinePosWaehlen, "Komplett", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.Kontaktsuche, "K", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.GesamtRabattBetrag, "R", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.GesamtRabattProzent, "R", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.PreisEingeben, "Eingabe", "Preis", True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.MengeEingeben, "Eingabe", "Menge", True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.BonParken, "P", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.BonAbbruch, "Abbruch", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.BonAbschluss, "Fertig", Nothing, True))
            ' BonAbschluss and BonAbschlussFertigstellen both show "Fertig" on the tablet, and
            ' BonAbschlussAbbrechen shares "Abbruch" with BonAbbruch.
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.BonAbschlussFertigstellen, "Fertig", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.BonAbschlussAbbrechen, "Abbruch", Nothing, True))
            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.ZahlungenZuruecksetzen, "Zahlungen rücksetzen", Nothing, True))

            _objFunktionsButtons.Add(New FunktionsButton(FunktionsGruppe.TABLETPositionsBearbeitung, FunktionsType.TABLETKontoWaehlen, "Konto wählen", Nothing, True))

        End Sub

        ''' <summary>
        ''' Ignores the tablet flag and returns the first entry in list order, or Nothing when no
        ''' entry has that type. For example, PositionLoeschen yields the desktop entry with
        ''' Delete.png, not the tablet "X" entry.
        ''' </summary>
        Public Function GetFunktionsButton(ByVal FunktionsType As FunktionsType) As IFunktionsButton
            Return _objFunktionsButtons.Where(Function(d) d.Type = FunktionsType).FirstOrDefault
        End Function
        ''' <summary>
        ''' Picks the entry whose TabletButton flag equals TabletButton. Returns Nothing if no button
        ''' of that type exists for that view.
        ''' </summary>
        Public Function GetFunktionsButton(ByVal FunktionsType As FunktionsType, TabletButton As Boolean) As IFunktionsButton
            ' For example, FensterSchliessen with True yields the "Schließen" entry, while False
            ' yields the earlier entry with empty captions. KassenEinstellungen with False yields
            ' the "Kassa" wrench entry.
            Return _objFunktionsButtons.Where(Function(d) d.Type = FunktionsType AndAlso d.TabletButton = TabletButton).FirstOrDefault
        End Function

#End Region

#Region "Funktionen und deren Bedienung"

        ''' <summary>
        ''' Walks all positions of the current receipt and stops at the first one that is not
        ''' text-only and has a quantity of exactly zero. It shows an error and returns False for
        ''' that position. Text-only lines are skipped, and an empty receipt passes with True.
        ''' </summary>
        Private Function BonParken_CheckParkenMoeglich() As Boolean
            For Each objPos As IPOSPosition In Beleg.Positionen
                If objPos.NurText = False AndAlso objPos.Menge = 0D Then
                    MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError("Parken von Positionen ohne Menge (0) nicht zulässig!")
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Decides whether the quantity plus and minus functions apply to the given position. A
        ''' placeholder row is not judged by itself but by the last real position before it.
        ''' </summary>
        Private Function MengePlusMinusMoeglich(ByVal Position As IPOSPosition) As Boolean

            ' In portrait tablet mode, a new placeholder row never allows plus or minus. In the
            ' other modes it falls through to the check below.
            If Me.EinstellungenKassa.TabletModusHochformat = True AndAlso Position.PlatzhalterNeu Then : Return False : End If
            ' Text-only positions have no quantity to change.
            If Position.NurText = True Then : Return False : End If

            ' When the receipt has positions and the given row is a placeholder, the answer comes
            ' from the last non-placeholder position. For example, with [item, text line,
            ' placeholder] that position is the text line, so the result is False. When the
            ' receipt reports zero positions, this block is skipped and a placeholder row returns
            ' True.
            If Beleg.AnzahlPositionen > 0 AndAlso Position.PlatzhalterNeu = True Then

                Dim objTempPos As IPOSPosition = Beleg.Positionen.Where(Function(p) p.PlatzhalterNeu = False).LastOrDefault
                ' Every position is a placeholder, so there is no real position to change.
                If objTempPos Is Nothing Then : Return False : End If

                If objTempPos.NurText Then : Return False : End If

            End If

            Return True

        End Function

#End Region

#Region "Zahlungen"

        ''' <summary>
        ''' Returns the cash handed out for the receipt, and 0 when there is none. A receipt total
        ''' of exactly zero always gives 0.
        ''' </summary>
        Private Function GetGeldAusgang() As Decimal
            If Beleg.GesamtSumme > 0D Then
                ' For a positive total, cash goes out only when vouchers were used. In that case
                ' the receipt must hold at least one Retourgeld payment entry, because First has
                ' no default value.
                If GetSummeGutscheine() > 0D Then
                    Dim dec As Decimal = Beleg.Zahlungsdaten.Where(Function(r) r.ZahlungsmittelType = ZahlungsmittelType.Retourgeld).Select(Function(r) r.Betrag).First
                    ' The cash payment is subtracted from the change amount. For example, change
                    ' of 20.00 and cash of 5.00 give 15.00. If the cash covers all of the change,
                    ' the method falls through to 0.
                    dec -= GetZahlungBarBetrag()
                    If dec > 0 Then
                        Return dec
                    End If
                End If
            ElseIf Beleg.GesamtSumme < 0D Then
                ' For a negative total, such as a return, the cash payment itself is negative. For
                ' example, a cash payment of -12.50 returns 12.50, while a zero or positive cash
                ' payment returns 0.
                Dim dec As Decimal = GetZahlungBarBetrag()
                If dec < 0D Then
                    Return Math.Abs(dec)
                End If
            End If
            Return 0D
        End Function

#End Region

#Region "Weitere Funktionen"

        ''' <summary>
        ''' Raised with empty arguments, so handlers learn only that closing failed. The reason
        ''' reaches the user through the message box instead.
        ''' </summary>
        Public Event AbschlussNichtMoeglich As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Clears IsBusy and Abschluss before raising the event, so handlers already see the
        ''' receipt as no longer busy or closing. The error message is shown only after all handlers
        ''' have run.
        ''' </summary>
        Public Sub RaiseEvent_AbschlussNichtMoeglich(ByVal Message As String)
            IsBusy = False
            Abschluss = False
            RaiseEvent AbschlussNichtMoeglich(Me, EventArgs.Empty)
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(Message)
        End Sub

#End Region

    End Class

End Namespace

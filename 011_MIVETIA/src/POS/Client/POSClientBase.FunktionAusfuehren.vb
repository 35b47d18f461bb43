' Dispatches point-of-sale function buttons to their actions, completes a receipt, checks the cash
' balance and switches admin mode. FunktionAusfuehren is the entry point: it checks permission,
' logs the button and hands tablet-control buttons off. It then branches on the button type and
' changes shared state such as EingabeText, AktuelleEingabeFunktion, AktuellePosition and the
' keyboard flags, and finally refreshes button enablement. BonAbschlussFertigstellen takes the
' pending payment input and asks KontrolleKassastandMinus whether the cash balance would go
' negative before calling BelegAbschliessen. OnAdminModusChanged rebuilds the navigation buttons
' for the new mode and notifies dependent bindings.
Option Explicit On
Imports System.Threading.Tasks
Imports MIVETIA.Caching.Client
Imports MIVETIA.Framework.Controls.Client
Imports MIVETIA.POS.Touch

Namespace POS.Client
Partial Public MustInherit Class POSClientBase
    Inherits ClientBase

#Region " Funktionsbutton Funktionen "

    ''' <summary>
    ''' Branches that leave with Exit Select reach SetButtonsEnabled at the end, while early Exit
    ''' Function paths (blocked quantity shortcut, parking refused, card reversal impossible) return
    ''' without refreshing button state.
    ''' </summary>
    Public Async Function FunktionAusfuehren(Button As IFunktionsButton) As Task
        ' A disallowed button returns before logging, so it leaves no log entry and changes
        ' nothing.
        If Not FunktionErlaubt(Button) Then Exit Function

        WritePOSLog($"DLL.POSClientBASE.FunktionAusfuehren Funktion: {Button.Type.ToString()}")

        ' Every button in the tablet-control group is handled by TABLETViewSteuerung alone,
        ' whatever its Type.
        If Button.Gruppe = FunktionsGruppe.TABLETSteuerung Then
            TABLETViewSteuerung.FunktionAusfuehren(Button)
            Exit Function
        End If

        Select Case Button.Type
            Case FunktionsType.EingabeLoeschen
                EingabeText = String.Empty
                Exit Select
            ' For these input-mode buttons the usual result is only that Button.Type becomes the
            ' current input function at the end of this case, so later typed text is read in that
            ' mode.
            Case FunktionsType.ProduktEingeben,
                 FunktionsType.MengeEingeben,
                 FunktionsType.PreisEingeben,
                 FunktionsType.TextEingeben,
                 FunktionsType.PositionsRabattBetrag,
                 FunktionsType.PositionsRabattProzent,
                 FunktionsType.MWSt,
                 FunktionsType.GesamtRabattBetrag,
                 FunktionsType.GesamtRabattProzent,
                 FunktionsType.MobilerScanner,
                 FunktionsType.Mengenberechnung
                ' A whole-receipt discount targets the last receipt line unless the current
                ' position is a new placeholder line.
                If (Button.Type = FunktionsType.GesamtRabattBetrag Or Button.Type = FunktionsType.GesamtRabattProzent) AndAlso AktuellePosition.PlatzhalterNeu = False Then
                    AktuellePosition = Beleg.Positionen.Last()
                End If
                ' User-defined buttons skip the input-mode switching entirely.
                If Button.BenutzerDefiniert Then
                    BenutzerdefinierteFunktionAusfuehren(Button)
                    Exit Select
                End If

                ' Quantity shortcut: with a number typed in product mode on a new placeholder
                ' line, pressing the quantity button applies the text as quantity at once.
                ' Example: EingabeText "3", mode ProduktEingeben, then
                ' EingabeTextUebernehmen(MengeEingeben, False) runs, the text is cleared and the
                ' mode becomes MengeEingeben.
                If Not (AktuellePosition Is Nothing) AndAlso
                    AktuellePosition.PlatzhalterNeu AndAlso
                    AktuelleEingabeFunktion = FunktionsType.ProduktEingeben AndAlso
                    Button.Type = FunktionsType.MengeEingeben AndAlso
                    EingabeTextIsDecimal() Then
                    If AktuelleEingabeFunktion = FunktionsType.MengeEingeben And Button.Type = FunktionsType.MengeEingeben Then
                        Exit Function
                    End If

                    Dim type = Button.Type
                    EingabeTextUebernehmen(type, False)
                    EingabeText = String.Empty

                    If type = AktuelleEingabeFunktion Then
                        Exit Select
                    End If

                    AktuelleEingabeFunktion = type
                    Exit Select
                End If

                AktuelleEingabeFunktion = Button.Type
            Case FunktionsType.PositionsAnzahlErhoehen
                'wird erst nach Eingabebestätigung aktuell übernommen. 
                'Hier nur möglich wenn Eingabebereich nicht aktiv ist
                If Not MengePlusMinusMoeglich(AktuellePosition) Then
                    Exit Select
                End If
                MengePlusMinus(True, False)
                Exit Select
            Case FunktionsType.PositionsAnzahlVerringern
                'wird erst nach Eingabebestätigung aktuell übernommen. 
                'Hier nur möglich wenn Eingabebereich nicht aktiv ist
                If Not MengePlusMinusMoeglich(AktuellePosition) Then
                    Exit Select
                End If

                MengePlusMinus(False, True)
                Exit Select
            Case FunktionsType.PositionLoeschen
                ' Deleting a new placeholder line only resets it and returns to product entry, so
                ' no receipt position is removed. Any other line is passed to OnPositionLoeschen.
                If AktuellePosition.PlatzhalterNeu Then
                    AktuellePosition.ResetPlatzhalter()
                    AktuelleEingabeFunktion = FunktionsType.ProduktEingeben
                    OnPositionChanged(AktuellePosition)
                    Exit Select
                End If

                OnPositionLoeschen(AktuellePosition)
                Exit Select
            Case FunktionsType.EingabeBestaetigen
                ' The keyboard is hidden only when text was typed. EingabeBestaetigen is awaited
                ' so that SetButtonsEnabled sees its result.
                If Not String.IsNullOrEmpty(EingabeText) AndAlso KeyboardAnzeigen Then
                    KeyboardAnzeigen = False
                End If

                Await EingabeBestaetigen()
                Exit Select
            Case FunktionsType.KeyboardAnzeigen
                ' Text input mode is forced even when this toggle hides the keyboard.
                KeyboardAnzeigen = Not KeyboardAnzeigen
                AktuelleEingabeFunktion = FunktionsType.TextEingeben

                Exit Select
            Case FunktionsType.KeyboardAnzeigenAbschlussBereich
                KeyboardAnzeigen = Not KeyboardAnzeigen
                ' In the closing area, product and text modes are kept. Any other mode is switched
                ' to text input.
                If AktuelleEingabeFunktion = FunktionsType.ProduktEingeben Or AktuelleEingabeFunktion = FunktionsType.TextEingeben Then
                    Exit Select
                End If

                AktuelleEingabeFunktion = FunktionsType.TextEingeben
                Exit Select
            Case FunktionsType.ProduktDetailSuche
                KeyboardAnzeigen = False
                KeyboardAnzeigenSuche = Not KeyboardAnzeigenSuche
                Exit Select
            Case FunktionsType.AktivePositionUp
                SelectPreviousPosition()
                Exit Select
            Case FunktionsType.AktivePositionDown
                SelectNextPosition()
                Exit Select
            Case FunktionsType.AdminSettings
                AdminModus = Not AdminModus
                Exit Select
            Case FunktionsType.FensterSchliessen
                Schliessen(ExitMode.KassaSchliessen)
                Exit Select
            Case FunktionsType.FensterAusblenden
                Schliessen(ExitMode.TouchAusblenden)
                AdminModus = False
                Exit Select
            Case FunktionsType.ProgrammBeenden
                Schliessen(ExitMode.ProgrammBeenden)
                Exit Select
            Case FunktionsType.KassenEinstellungen
                ShowSettings()
                Exit Select
            Case FunktionsType.BonAbschluss
                ' An empty receipt does nothing. Otherwise the SchnellAbschluss setting chooses
                ' quick or standard closing, whereas the StandardAbschluss button below skips both
                ' checks.
                If Beleg.Positionen.Count <= 0 Then Exit Select
                If EinstellungenKassa.SchnellAbschluss Then
                    AbschlussAnzeigen(ArtAbschluss.SchnellAbschluss)
                    Exit Select
                End If
                AbschlussAnzeigen(ArtAbschluss.StandardAbschluss)
            Case FunktionsType.StandardAbschluss
                AbschlussAnzeigen(ArtAbschluss.StandardAbschluss)
            Case FunktionsType.BonAbschlussAbbrechen
                Abschluss = False
            Case FunktionsType.BonParken, FunktionsType.GeparktenBonAufnehmen
                ' ParkenAktivieren gets True for resuming a parked receipt and False for parking.
                ' Parking is refused early when BonParken_CheckParkenMoeglich fails.
                If Button.Type = FunktionsType.BonParken AndAlso Not BonParken_CheckParkenMoeglich() Then Exit Function
                Await ParkFunktion.ParkenAktivieren(Button.Type = FunktionsType.GeparktenBonAufnehmen)
            Case FunktionsType.KassaSperre
                KassaSperren()
                Exit Select
            Case FunktionsType.LadeOeffnen
                LadeOffnen()
                Exit Select
            Case FunktionsType.BonAbschlussFertigstellen
                ' The voucher flag chooses the voucher completion mode over the standard one.
                If _booAbschlussWertgutschein Then
                    BonAbschlussFertigstellen(ArtAbschluss.WertgutscheinAbschluss)
                    Exit Select
                End If
                BonAbschlussFertigstellen(ArtAbschluss.StandardAbschluss)
                Exit Select
            Case FunktionsType.BonAbschlussZweitschrift
                ZweitschriftDrucken()
                Exit Select
            Case FunktionsType.BonAbbruch, FunktionsType.NeuerBarverkauf
                ' Bill splitting is reset before a fresh sale starts, both on cancel and on a new
                ' cash sale.
                ParkFunktion.ResetBonSplitten()
                NeuerBarverkauf()
                Exit Select
            Case FunktionsType.ZurueckBonSplitten
                ' In quick-closing mode AbschlussFertig is cleared. A new sale is started before
                ' returning to bill splitting.
                If EinstellungenKassa.SchnellAbschluss Then
                    AbschlussFertig = False
                End If

                NeuerBarverkauf()
                ParkFunktion.ZurueckZuBonSplitten()
                Exit Select
            Case FunktionsType.ZahlungenZuruecksetzen
                ' With a card-terminal payment present, an inactive terminal blocks the reset with
                ' an error. If no reversal exists yet, a reversal is started instead of the reset.
                ' Payments are only reset directly when neither case applies.
                If BankomatZahlungVorhanden And (BankomatTerminal.Aktiv = False) Then
                    CacheContainer.UIFunctions.ShowMessageBoxError("Storno Bankomatzahlung nicht möglich. Terminal nicht bereit!")
                    Exit Function
                End If

                If BankomatZahlungVorhanden And (BankomatStornoVorhanden = False) Then
                    BankomatStornoStarten()
                    Exit Select
                End If

                ZahlungenZuruecksetzen(True)
                Exit Select
            Case FunktionsType.Nullbeleg
                ' A zero receipt is closed in standard mode with the second argument True, unlike
                ' the normal completion path, which passes False.
                BelegAbschliessen(ArtAbschluss.StandardAbschluss, True)
                Exit Select
            Case FunktionsType.EingabeAbbrechen
                ' Both keyboards are hidden and focus is returned to the input text.
                KeyboardAnzeigen = False
                KeyboardAnzeigenSuche = False
                RaiseEventSetFocusEingabeText()
            Case Else
                Exit Select
        End Select

        SetButtonsEnabled()
    End Function

#End Region

#Region "Abschluss"

    ''' <summary>
    ''' As an Async Sub this cannot be awaited by callers. The day-closing, payment and cash checks
    ''' run only when no receipt type is selected or it is Rechnung or Trainingsbuchung. Other types
    ''' go straight to the terminal flag check and closing.
    ''' </summary>
    Protected Async Sub BonAbschlussFertigstellen(ArtAbschluss As ArtAbschluss)

        If SelectedBelegArt_AbschlussAuswahl Is Nothing Or (SelectedBelegArt_AbschlussAuswahl IsNot Nothing AndAlso (SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Rechnung Or SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Trainingsbuchung)) Then
            CheckTagesabschluss(True)
            ' CheckTagesabschluss runs before TagAbgeschlossen is read. Repeated receipts
            ' (Beleg.Wiederholen) may still be completed after the day is closed.
            If (Beleg.Wiederholen = False) AndAlso TagAbgeschlossen Then
                CacheContainer.UIFunctions.ShowMessageBoxError("Dieser Tag wurde bereits abgeschlossen. Es können keine Belege mehr erfasst werden.")
                Exit Sub
            End If

            ' Pending payment input is taken only when the total and the open amount share a sign
            ' and payment closing is possible. Example: total 20 and open 5 are taken, total -20
            ' and open -5 are taken as a refund, and total 20 with open 0 is not.
            If (
                (
                    Beleg.GesamtSumme > 0 AndAlso
                    Beleg.OffenerBetrag > 0) And
                    ZahlungsAbschlussMoeglich) Or (
                (
                    Beleg.GesamtSumme < 0 AndAlso
                    Beleg.OffenerBetrag < 0) And
                    ZahlungsAbschlussMoeglich) Then
                ' With a payment terminal the flag is set before taking the payment, so the method
                ' returns at the flag check below without calling BelegAbschliessen.
                If AktuellesZahlungsmittel.Type = ZahlungsmittelType.PaymentTerminal Then
                    BankomatTerminal.BonAbschlussFertigstellen = True
                End If
                EingabeZahlungUebernehmen()
            End If

            ' A negative cash balance stops completion. The check already showed the error and
            ' raised AbschlussNichtMoeglich.
            If Await KontrolleKassastandMinus(GetGeldAusgang()) Then Exit Sub
        End If

        If BankomatTerminal.BonAbschlussFertigstellen Then Exit Sub

        ' Quick closing records the last total before the receipt is closed.
        If EinstellungenKassa.SchnellAbschluss Then
            SetLetzterGesamtbetrag(False)
        End If

        BelegAbschliessen(ArtAbschluss, False)
    End Sub

    ''' <summary>
    ''' Returns True when either check finds the cash balance would drop below zero. Both checks
    ''' always run, and each failing check shows the error and raises AbschlussNichtMoeglich, so the
    ''' message can appear twice.
    ''' </summary>
    Protected Friend Async Function KontrolleKassastandMinus(BetragAusgabe As Decimal) As Task(Of Boolean)

        Dim bummelbetrag As Decimal
        Dim KassastandMinus As Boolean = False

        Dim decSummeBargeldAktuell As Decimal = GetSummeBargeld()
        Dim decKassastandAktuell As Decimal = Await GetKassastand()
        Dim decBetrag As Decimal

        ' For a repeated receipt only the change against the original cash outflow counts.
        ' Example: original 30 and now 50 gives 20 to check, while now 20 gives -10, which is not
        ' checked.
        If Bon_Wiederholung Then
            decBetrag = BetragAusgabe - _decGeldAusgangUrspruenglich
        Else
            decBetrag = BetragAusgabe
        End If

        ' Example: balance 15 and outflow 20 gives 15 - 20 < 0, so the result is True.
        If decBetrag > 0 AndAlso
               (decKassastandAktuell - Math.Abs(decBetrag)) < 0 Then
            CacheContainer.UIFunctions.ShowMessageBoxError("Achtung Minus-Kassastand! Abschluss daher nicht möglich.")
            RaiseEvent AbschlussNichtMoeglich(Me, EventArgs.Empty)
            KassastandMinus = True
        End If

        ' Runs only when an original cash sum above zero was recorded. The absolute change of the
        ' cash sum is tested. Example: original 40 and now 10 gives 30, which fails against a
        ' balance of 25.
        If _decSummeBargeldUrsprünglich > 0 Then
            bummelbetrag = Math.Abs(decSummeBargeldAktuell - _decSummeBargeldUrsprünglich)

            If bummelbetrag > 0 AndAlso
               (decKassastandAktuell - Math.Abs(bummelbetrag)) < 0 Then
                CacheContainer.UIFunctions.ShowMessageBoxError("Achtung Minus-Kassastand! Abschluss daher nicht möglich.")
                RaiseEvent AbschlussNichtMoeglich(Me, EventArgs.Empty)
                KassastandMinus = True
            End If
        End If

        Return KassastandMinus
    End Function

#End Region

#Region " Funktionen "

    ''' <summary>
    ''' Entering admin mode fills three lists through OnNavigationsButtonsAdminModus and initialises
    ''' the admin navigation from them. Leaving it reloads the normal buttons from
    ''' GetNavigationsButtonKassaDataItems. IsBusy is set around each rebuild.
    ''' </summary>
    Private Async Sub OnAdminModusChanged()
        If AdminModus Then
            Dim items = New List(Of INavigationsButtonKassaDataItem)()
            Dim ItemsEinstellungenWarengruppe = New List(Of IFiliallager)()
            Dim ItemsEinstellungenKassaBelegkreis = New List(Of IKassaBelegkreis)()

            IsBusy = True
            OnNavigationsButtonsAdminModus(items, ItemsEinstellungenWarengruppe, ItemsEinstellungenKassaBelegkreis)
            NavigationsButtons.InitializeAdminModus(items, ItemsEinstellungenWarengruppe, ItemsEinstellungenKassaBelegkreis)
            IsBusy = False

            ' The first navigation level is selected only when more than one level exists.
            If NavigationsEbeneItems.Count > 1 Then SelectedNavigationsEbene = NavigationsEbeneItems.First()
        Else
            IsBusy = True
            With NavigationsButtons
                .Initialize(EinstellungenKassa, Await GetNavigationsButtonKassaDataItems())
            End With
            IsBusy = False

        End If

        CheckAdminModusProduktbuttons()
        If Optionen IsNot Nothing Then
            Optionen.OptionButtonViewer.AdminModus = AdminModus
        End If
        NavigationsButtons.AdminModus = AdminModus


        ' On leaving admin mode outside portrait tablet layout, the first visible navigation
        ' button becomes current.
        If AdminModus = False AndAlso NavigationsButtons.Count > 0 AndAlso EinstellungenKassa.TabletModusHochformat = False Then
            AktuellerNavigationsButton = VisibleNavigationsButtons.First()
        End If

        ' These notifications make bindings re-read properties that depend on admin mode.
        OnPropertyChanged("PopupText_AdminMode")
        OnPropertyChanged("DisableEingabebereich")
        OnPropertyChanged("DisableEingabeZeile")
        OnPropertyChanged("SchnellparkenEnabled")
        If Optionen IsNot Nothing Then
            Optionen.OnCheckDisableOptionenBereich()
        End If
        RaiseEvent AdminModusChanged(Me, EventArgs.Empty)
    End Sub

#End Region

End Class
End Namespace

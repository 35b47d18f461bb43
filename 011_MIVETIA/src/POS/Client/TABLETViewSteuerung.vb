' Drives the tablet-mode POS screens by reacting to changes on a shared POSClientBase, working out
' which buttons and actions are enabled, and switching between the tablet view models. The
' constructor subscribes to property changes on the client, its ParkFunktion and its cash-register
' settings. While portrait mode is on, it also subscribes to the display events for daily closing,
' change money and cash deposit. The enabled properties are computed on every read and
' re-announced through OnPropertyChanged when the values they depend on change. User function
' buttons are wrapped in commands that all route to FunktionAusfuehren, which re-checks
' FunktionErlaubt before dispatching. BonParken records which view BonParkenAbbrechen later
' returns to.
Imports System.ComponentModel
Imports C1.C1Zip
Imports C1.Util.Localization
Imports MIVETIA.Caching.Client
Imports MIVETIA.POS.Touch

Namespace POS.Client
Public Class TABLETViewSteuerung
    Inherits ObjectBase

#Region "Member"
    ''' <summary>
    ''' Starts as Erfassen, so BonParkenAbbrechen returns to the entry view when BonParken has not
    ''' run before it.
    ''' </summary>
    Private _objBonParkenAbbrechenView As BonParkenAbbrechenView = BonParkenAbbrechenView.Erfassen

#End Region

#Region "Konstrukor"

    Public Sub New(ByVal POSClient As POSClientBase)
        ' Assigned first because SetButtonsEnabled and all handlers read the client through the
        ' POSClient property.
        _objPOSClient = POSClient
        _objNavigationButtonsViewer = New TabletNavigationButtonsViewer(POSClient.NavigationsButtons)

        ' Sets the initial enabled state of the entry buttons before any change event has arrived.
        SetButtonsEnabled()

        AddHandler POSClient.ParkFunktion.PropertyChanged, AddressOf OnParkFunktionPropertyChanged
        AddHandler POSClient.PropertyChanged, AddressOf OnClientPropertyChanged
        ' The three display handlers are wired only in portrait mode; the settings handler below
        ' adds or removes them whenever TabletModusHochformat changes afterwards.
        If POSClient.EinstellungenKassa.TabletModusHochformat Then
            AddHandler POSClient.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigeChanged
            AddHandler POSClient.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
            AddHandler POSClient.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahme
        End If
        AddHandler POSClient.EinstellungenKassa.PropertyChanged, Sub(sender, e)

                                                                     ' Only a change of TabletModusHochformat matters
                                                                     ' here. False removes the three display handlers and
                                                                     ' True adds them again.
                                                                     If (e.PropertyName.Equals("TabletModusHochformat")) Then
                                                                         If POSClient.EinstellungenKassa.TabletModusHochformat = False Then
                                                                             RemoveHandler POSClient.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigeChanged
                                                                             RemoveHandler POSClient.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
                                                                             RemoveHandler POSClient.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahme
                                                                         Else
                                                                             AddHandler POSClient.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigeChanged
                                                                             AddHandler POSClient.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
                                                                             AddHandler POSClient.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahme
                                                                         End If
                                                                     End If
                                                                 End Sub

        _objVerkaeuferViewer = New TabletVerkaeuferViewer(POSClient.VerkaeuferCollection)

        ' Buttons with Flag 1 go to the position level and buttons with Flag 2 to the overall
        ' level; any other flag value is not used. Command and button are added in the same pass,
        ' so both lists of one level have matching indexes.
        For Each Button In POSClient.BenutzerFunktionsButtons.Where(Function(b) b.Flag = 1)
            BenutzerFunktionsCommands_Positionsebene.Add(New FunktionsCommand(Button, AddressOf FunktionAusfuehren))
            BenutzerFunktionsButtons_Positionsebene.Add(Button)
        Next

        For Each Button In POSClient.BenutzerFunktionsButtons.Where(Function(b) b.Flag = 2)
            BenutzerFunktionsCommands_Gesamtebene.Add(New FunktionsCommand(Button, AddressOf FunktionAusfuehren))
            BenutzerFunktionsButtons_Gesamtebene.Add(Button)
        Next

    End Sub

#End Region

#Region "Properties"

    Private ReadOnly Property POSClient As POSClientBase
        Get
            Return _objPOSClient
        End Get
    End Property
    Private _objPOSClient As POSClientBase = Nothing

    Public ReadOnly Property NavigationButtonsViewer As ITabletNavigationButtonsViewer
        Get
            Return _objNavigationButtonsViewer
        End Get
    End Property
    Private _objNavigationButtonsViewer As ITabletNavigationButtonsViewer

    Public ReadOnly Property VerkauferViewer As ITabletVerkaeuferViewer
        Get
            Return _objVerkaeuferViewer
        End Get
    End Property
    Private _objVerkaeuferViewer As ITabletVerkaeuferViewer = Nothing

    Public ReadOnly Property ErfassenFertigstellenEnabled As Boolean
        Get
            ' True only for exactly one selected bon; none or several give False.
            Return POSClient.ParkFunktion.SelectedBons.Count = 1
        End Get
    End Property

    Public ReadOnly Property FertigstellenParkenEnabled As Boolean
        Get
            ' Or does not short-circuit, so Beleg must be set even when Wiederaufnahme is already
            ' True. The trailing "Or False" leaves the result unchanged. The result is True only
            ' when the bon is not resumed, not a storno and not a repeat.
            Return If(POSClient.Wiederaufnahme Or POSClient.Beleg.IstStornoBeleg Or POSClient.Beleg.Wiederholen = True Or False, False, True)
        End Get
    End Property

    Public ReadOnly Property KundensucheEnabled As Boolean
        Get
            ' Adds two more blocking cases to the storno and repeat checks: a bon built from a
            ' delivery note, and a closing document type that has already been selected.
            Return If(POSClient.Beleg.IstStornoBeleg Or POSClient.Beleg.Wiederholen = True Or False Or POSClient.Bon_aus_Lieferschein Or POSClient.SelectedBelegArt_AbschlussAuswahl IsNot Nothing, False, True)
        End Get
    End Property

    Public ReadOnly Property GesamtRabattEnabled As Boolean
        Get
            ' When neither storno nor repeat applies, the cash-register setting decides.
            Return If(POSClient.Beleg.IstStornoBeleg Or POSClient.Beleg.Wiederholen = True Or False, False, POSClient.EinstellungenKassa.GesamtRabattErlaubt)
        End Get
    End Property

    Public ReadOnly Property PositionsRabattEnabled As Boolean
        Get
            ' A text-only current position never allows a position discount, whatever the setting
            ' says.
            If POSClient.AktuellePosition IsNot Nothing AndAlso POSClient.AktuellePosition.NurText = True Then Return False
            Return If(POSClient.Beleg.IstStornoBeleg Or POSClient.Beleg.Wiederholen = True Or False, False, POSClient.EinstellungenKassa.PositionsRabattErlaubt)
        End Get
    End Property

    Public ReadOnly Property ButtonRabattEnabled As Boolean
        Get
            If Not PositionsRabattEnabled Then Return False
            ' A new placeholder position on a bon without positions has nothing to discount.
            If POSClient.AktuellePosition IsNot Nothing AndAlso POSClient.AktuellePosition.PlatzhalterNeu AndAlso POSClient.Beleg.AnzahlPositionen = 0 Then Return False
            ' With a placeholder, reads the second-to-last entry of Positionen; for example, with
            ' a Count of 3 it checks index 1, and if that entry is text-only the button stays
            ' disabled.
            If POSClient.AktuellePosition IsNot Nothing AndAlso POSClient.AktuellePosition.PlatzhalterNeu AndAlso POSClient.Beleg.AnzahlPositionen >= 1 AndAlso POSClient.Beleg.Positionen(POSClient.Beleg.Positionen.Count - 2).NurText Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property BenutzerFunktionsCommands_Positionsebene As List(Of FunktionsCommand)
        Get
            Return _objBenutzerFunktionsCommands_Positionsebene
        End Get
    End Property
    Private _objBenutzerFunktionsCommands_Positionsebene As New List(Of FunktionsCommand)

    ''' <summary>
    ''' Private, unlike the position-level commands; only the matching button list is exposed.
    ''' </summary>
    Private ReadOnly Property BenutzerFunktionsCommands_Gesamtebene As List(Of FunktionsCommand)
        Get
            Return _objBenutzerFunktionsCommands_Gesamtebene
        End Get
    End Property
    Private _objBenutzerFunktionsCommands_Gesamtebene As New List(Of FunktionsCommand)

    Public ReadOnly Property BenutzerFunktionsButtons_Positionsebene As List(Of IFunktionsButton)
        Get
            Return _objBenutzerFunktionsButtons_Positionsebene
        End Get
    End Property
    Private _objBenutzerFunktionsButtons_Positionsebene As New List(Of IFunktionsButton)

    Public ReadOnly Property BenutzerFunktionsButtons_Gesamtebene As List(Of IFunktionsButton)
        Get
            Return _objBenutzerFunktionsButtons_Gesamtebene
        End Get
    End Property
    Private _objBenutzerFunktionsButtons_Gesamtebene As New List(Of IFunktionsButton)

#End Region

    ''' <summary>
    ''' Public refresh point; at present it only re-evaluates the two entry buttons.
    ''' </summary>
    Public Sub SetButtonsEnabled()

        SetEinstiegsButtonEnabled()

    End Sub

    Private Sub SetButtonEnabled(ByVal Type As FunktionsType)

        ' If the client returns no button of this type, nothing changes.
        Dim objButton As IFunktionsButton = POSClient.GetFunktionsButton(Type, True)
        If objButton IsNot Nothing Then
            objButton.Enabled = FunktionErlaubt(objButton)
        End If

    End Sub

    ''' <summary>
    ''' Only the two entry types have rules; every other type is always allowed. Erfassen is blocked
    ''' after the day is closed. Otherwise it needs either a new-cash-sale table area or a table
    ''' area with exactly one selected bon. Abrechnen needs an open day and at least one selected
    ''' bon with positions. For example, two selected bons with 0 and 3 positions give True.
    ''' </summary>
    Private Function FunktionErlaubt(ByVal Button As IFunktionsButton) As Boolean

        If Button.Type = FunktionsType.TABLETPositionenErfassen Then
            If POSClient.TagAbgeschlossen Then
                Return False
            ElseIf POSClient.ParkFunktion.AktuellerTischBereich IsNot Nothing AndAlso POSClient.ParkFunktion.AktuellerTischBereich.NeuerBarverkauf Then
                Return True
            ElseIf POSClient.ParkFunktion.AktuellerTischBereich IsNot Nothing AndAlso POSClient.ParkFunktion.SelectedBons.Count = 1 Then
                Return True
            Else
                Return False
            End If
        ElseIf Button.Type = FunktionsType.TABLETPositionenAbrechnen Then
            If POSClient.TagAbgeschlossen Then
                Return False

            ElseIf POSClient.ParkFunktion.SelectedBons.Count > 0 Then
                If POSClient.ParkFunktion.SelectedBons.Where(Function(b) b.AnzahlPositionen > 0).Count > 0 Then
                    Return True
                End If
            End If
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub SetEinstiegsButtonEnabled()

        SetButtonEnabled(FunktionsType.TABLETPositionenAbrechnen)
        SetButtonEnabled(FunktionsType.TABLETPositionenErfassen)
        ' ErfassenFertigstellenEnabled also depends on SelectedBons, so it is re-announced
        ' together with the buttons.
        OnPropertyChanged("ErfassenFertigstellenEnabled")

    End Sub

    Private Sub OnParkFunktionPropertyChanged(Sender As Object, e As PropertyChangedEventArgs)

        ' Only these two properties feed FunktionErlaubt for the entry buttons.
        If e.PropertyName.Equals("AktuellerTischBereich") OrElse _
           e.PropertyName.Equals("SelectedBons") Then

            SetEinstiegsButtonEnabled()

        End If

    End Sub

    Private Sub OnClientPropertyChanged(Sender As Object, e As PropertyChangedEventArgs)

        ' A resumed bon changes these three flags, so bound views are told to re-read them.
        If e.PropertyName.Equals("Wiederaufnahme") Then
            OnPropertyChanged("FertigstellenParkenEnabled")
            OnPropertyChanged("KundensucheEnabled")
            OnPropertyChanged("GesamtRabattEnabled")

        ElseIf e.PropertyName.Equals("Abschluss") Then
            ' Only the first new-cash-sale table area is toggled. It is disabled while Abschluss
            ' is True and enabled again when Abschluss becomes False.
            Dim objTischBereich As ITischBereich = POSClient.ParkFunktion.TischBereiche.Where(Function(t) t.NeuerBarverkauf).FirstOrDefault
            If objTischBereich IsNot Nothing Then
                objTischBereich.IsEnabled = Not POSClient.Abschluss
            End If

        ElseIf e.PropertyName.Equals("AktuellePosition") Then
            ' Both discount flags depend on the current position.
            OnPropertyChanged("PositionsRabattEnabled")
            OnPropertyChanged("ButtonRabattEnabled")

        End If

    End Sub

    ''' <summary>
    ''' Lets outside code force bound views to re-read ButtonRabattEnabled when no AktuellePosition
    ''' change has been raised.
    ''' </summary>
    Public Sub CheckButtonRabattEnabled()
        OnPropertyChanged("ButtonRabattEnabled")
    End Sub

    Private Sub OnTagesabschlussAnzeigeChanged(sender As Object, e As EventArgs)

        ' Shows the daily-closing view when it is to be shown, otherwise goes back to the entry
        ' screen.
        If _objPOSClient.Tagesabschluss.Anzeigen Then
            TABLETTagesabschlussViewModel.Anzeigen()
        Else
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
        End If

    End Sub

    Private Sub OnWechselgeldAnzeigenChanged(Sender As Object, e As EventArgs)
        'Wechselgeld wird Verkaufsraumabhängig ein und ausgeblendet
        If _objPOSClient.WechselGeld.Anzeigen Then
            TABLETWechselgeldViewModel.Anzeigen()
        Else
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
        End If
    End Sub

    Private Sub OnBarEinlageEntnahme(Sender As Object, e As EventArgs)

        ' When hidden, it returns to the daily-closing view instead of the entry screen.
        If _objPOSClient.BarEinlageEntnahme.Anzeigen Then
            TABLETBareinlageViewModel.Anzeigen()
        Else
            TABLETTagesabschlussViewModel.Anzeigen()
        End If

    End Sub

    Public Sub SetAktuelleEingabefunktion(ByVal Eingabefunktion As FunktionsType)

        ' Only Zahlungsmittel is handled and selects the first available payment method; an empty
        ' selection passes Nothing.
        If Eingabefunktion = FunktionsType.Zahlungsmittel Then
            POSClient.ZahlungsmittelAuswaehlen(POSClient.ZahlungsmittelAuswahl.FirstOrDefault)
        End If

    End Sub

    Public Sub BonParken(AbbrechenView As Integer)
        ' The Integer is compared with the enum values. Any value other than 1 or 2, such as 0 for
        ' None, keeps the previously stored view. Abschluss is set and navigation happens in every
        ' case.
        Select Case AbbrechenView
            Case BonParkenAbbrechenView.Erfassen
                _objBonParkenAbbrechenView = BonParkenAbbrechenView.Erfassen
            Case BonParkenAbbrechenView.Fertigstellen
                _objBonParkenAbbrechenView = BonParkenAbbrechenView.Fertigstellen
        End Select
        POSClient.Abschluss = True
        TABLETMainViewModel.Current.ZurueckZuEinstieg()
    End Sub

    Public Sub BonParkenAbbrechen()
        ' The Erfassen path resets Abschluss to False before showing entry, while the
        ' Fertigstellen path leaves it True.
        Select Case _objBonParkenAbbrechenView
            Case BonParkenAbbrechenView.Erfassen
                POSClient.Abschluss = False
                TABLETErfassenViewModel.Anzeigen()
            Case BonParkenAbbrechenView.Fertigstellen
                TABLETFertigstellenViewModel.Anzeigen()
        End Select
    End Sub

    Private Sub Erfassen()
        ' Runs the multi-selection state check before the entry view opens.
        POSClient.ParkFunktion.CheckTABLETPositionenErfassen_MehrfachAuswahlState()

        TABLETErfassenViewModel.Anzeigen()
    End Sub

    Protected Friend Sub Abrechnen()

        ' Bons may only be taken over together when they belong to one customer. Bons with
        ' AdressenID -1 are left out of the comparison. For example, IDs 5, -1 and 7 give the
        ' distinct set {5, 7}, a count of 2, so the message is shown and nothing opens.
        If POSClient.ParkFunktion.MehrfachAuswahl AndAlso POSClient.ParkFunktion.SelectedBons.Count > 1 Then
            If POSClient.ParkFunktion.SelectedBons.Where(Function(k) k.AdressenID <> -1).Select(Function(k) k.AdressenID).Distinct.Count > 1 Then
                CacheContainer.UIFunctions.ShowMessageBox("Bon Aufnehmen nicht möglich, da es sich nicht um den gleichen Kunden handelt!")
                Exit Sub
            End If
        End If
        TABLETAbrechnenViewModel.Anzeigen()

    End Sub

    Public Sub ViewAbrechnenWeiter()

        ' At least one position must be marked Uebernehmen. PositionenAufnehmen is set before
        ' ParkenFertigstellen(True) is called.
        If POSClient.ParkFunktion.VorhandenePositionen.Where(Function(p) p.Uebernehmen).Count = 0 Then
            CacheContainer.UIFunctions.ShowMessageBoxInfo("Sie müssen mindestens eine Position für die Abrechnung markieren!")
            Exit Sub
        Else
            POSClient.ParkFunktion.PositionenAufnehmen = True
            POSClient.ParkFunktion.ParkenFertigstellen(True)
        End If

    End Sub

    Public Sub ViewAbrechnenWeiter_Abschluss()

        ' The SchnellAbschluss setting chooses between the fast and the standard closing dialog.
        If POSClient.EinstellungenKassa.SchnellAbschluss Then
            POSClient.AbschlussAnzeigen(POSClientBase.ArtAbschluss.SchnellAbschluss)
        Else
            POSClient.AbschlussAnzeigen(POSClientBase.ArtAbschluss.StandardAbschluss)
        End If

    End Sub

    Public Sub ZurueckZuEinstieg()

        TABLETMainViewModel.Current.ZurueckZuEinstieg()

    End Sub

#Region "Eigenschaften"
    ''' <summary>
    ''' The numeric values match the Integer that BonParken receives.
    ''' </summary>
    Public Enum BonParkenAbbrechenView
        None = 0
        Erfassen = 1
        Fertigstellen = 2
    End Enum

#End Region

#Region "SwitchTabletKeysEvent"

    Public Event SwitchTabletKeys As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Raises SwitchTabletKeys with empty arguments; the class only notifies its subscribers.
    ''' </summary>
    Public Sub RaiseEventSwitchTabletKeys()

        RaiseEvent SwitchTabletKeys(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "SwitchZahlenSonderzeichenEvent"

    Public Event SwitchZahlenSonderzeichen As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Raises SwitchZahlenSonderzeichen with empty arguments; the class only notifies its
    ''' subscribers.
    ''' </summary>
    Public Sub RaiseEventSwitchZahlenSonderzeichen()

        RaiseEvent SwitchZahlenSonderzeichen(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "Events"

#End Region

    ''' <summary>
    ''' Async Sub, so the caller cannot await it and exceptions from the awaited call are not
    ''' returned to it. FunktionErlaubt is checked again at run time, so a command fired while its
    ''' button is disabled does nothing. The entry, close, exit and settings types are handled here
    ''' and all others go to the client.
    ''' </summary>
    Public Async Sub FunktionAusfuehren(ByVal Button As IFunktionsButton)

        If FunktionErlaubt(Button) Then

            Select Case Button.Type
                Case FunktionsType.TABLETPositionenErfassen
                    Erfassen()
                Case FunktionsType.TABLETPositionenAbrechnen
                    Abrechnen()
                Case FunktionsType.FensterSchliessen
                    POSClient.Schliessen(ExitMode.KassaSchliessen)
                Case FunktionsType.ProgrammBeenden
                    POSClient.Schliessen(ExitMode.ProgrammBeenden)
                Case FunktionsType.KassenEinstellungen
                    POSClient.ShowSettings()
                Case Else
                    Await POSClient.FunktionAusfuehren(Button)
            End Select

        Else
            Return
        End If

    End Sub

    Protected Friend Async Sub ShowPreisEingabe()
        ' Opens the value-entry dialog at position level with the shown arguments and waits until
        ' it closes.
        Await MIVETIA.POS.Touch.DialogWindow.ShowDialogWindow(New TABLETEingabeWertViewModel(Me.POSClient, False, FunktionsButtonEbene.PositionsEbene, True), New TABLETEingabeWertView)

    End Sub


End Class
End Namespace

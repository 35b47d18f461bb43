' Binds the buttons of the touch register's closing area to actions. The constructor builds one
' FunktionsCommand per FunktionsType, and the overridden FunktionAusfuehren picks, by type, one of
' four paths: open a dialog here, toggle one of the client's two popup flags, forward to the
' client, or fall back to the base handling. Client events also open dialogs. User log-on and lock
' requests do so unconditionally. The day-closing, change-money, cash in/out and voucher dialogs
' open through AnzeigenChanged handlers that are attached only while TabletModusHochformat is off.
' The client from the base class (Me.Client) is the shared state that every path reads and writes.
Imports MIVETIA.POS.Client


Namespace POS.Touch

    Public Class AbschlussBereichViewModel
        Inherits POSViewModelBase
#Region " Konstruktor "
        ''' <summary>
        ''' Receives the shared client and passes it to the base; it also keeps its own reference in
        ''' _objPOSClient, while the rest of the class reads the client through Me.Client.
        ''' </summary>
        Sub New(ByVal CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)
            _objPOSClient = CurrentClient

            ' Each command property is filled once here from its FunktionsType. Names and types do
            ' not always match: KeyboardAnzeigenCommand uses KeyboardAnzeigenAbschlussBereich and
            ' SchliessenCommand uses FensterSchliessen.
            Me.BonAbschlussCommand = Me.CreateFunktionsCommand(FunktionsType.BonAbschluss)

            Me.GesamtRabattBetragCommand = Me.CreateFunktionsCommand(FunktionsType.GesamtRabattBetrag)

            Me.GesamtRabattProzentCommand = Me.CreateFunktionsCommand(FunktionsType.GesamtRabattProzent)

            Me.BonParkenCommand = Me.CreateFunktionsCommand(FunktionsType.BonParken)

            Me.GeparktenBonAufnehmenCommand = Me.CreateFunktionsCommand(FunktionsType.GeparktenBonAufnehmen)

            Me.BonWiederholenCommand = Me.CreateFunktionsCommand(FunktionsType.BonWiederholen)

            Me.BonAbbruchCommand = Me.CreateFunktionsCommand(FunktionsType.BonAbbruch)

            Me.KassenEinstellungenCommand = Me.CreateFunktionsCommand(FunktionsType.KassenEinstellungen)

            Me.AdminSettingsCommand = Me.CreateFunktionsCommand(FunktionsType.AdminSettings)

            Me.KassierWechselCommand = Me.CreateFunktionsCommand(FunktionsType.KassierWechsel)

            Me.KeyboardAnzeigenCommand = Me.CreateFunktionsCommand(FunktionsType.KeyboardAnzeigenAbschlussBereich)

            Me.SchliessenCommand = Me.CreateFunktionsCommand(FunktionsType.FensterSchliessen)

            Me.FensterAusblendenCommand = Me.CreateFunktionsCommand(FunktionsType.FensterAusblenden)

            Me.ProgrammbendenCommand = Me.CreateFunktionsCommand(FunktionsType.ProgrammBeenden)

            Me.SchliessenDropDownCommand = Me.CreateFunktionsCommand(FunktionsType.FensterSchliessenDropDown)

            Me.SettingsDropDownCommand = Me.CreateFunktionsCommand(FunktionsType.SettingsDropDown)

            Me.KontaktsucheCommand = Me.CreateFunktionsCommand(FunktionsType.Kontaktsuche)

            Me.KassaSperreCommand = Me.CreateFunktionsCommand(FunktionsType.KassaSperre)

            Me.LadeOeffnenCommand = Me.CreateFunktionsCommand(FunktionsType.LadeOeffnen)

            Me.LieferscheineAuswaehlenCommand = Me.CreateFunktionsCommand(FunktionsType.LieferscheineAuswaehlen)

            Me.KundenNotizCommand = Me.CreateFunktionsCommand(FunktionsType.KundenNotiz)

            ' Outside admin mode, FunktionAusfuehren handles the cash in/out, change-money,
            ' voucher and day-closing types itself. Nullbeleg is forwarded to the client after the
            ' settings popup is closed.
            Me.BareinlagenEntnahmeCommand = Me.CreateFunktionsCommand(FunktionsType.BareinlageBarentnahme)
            Me.WechselgeldCommand = Me.CreateFunktionsCommand(FunktionsType.Wechselgeld)
            Me.WertgutscheinCommand = Me.CreateFunktionsCommand(FunktionsType.Wertgutschein)
            Me.TagesabschlussCommand = Me.CreateFunktionsCommand(FunktionsType.Tagesabschluss)
            Me.NullbelegCommand = Me.CreateFunktionsCommand(FunktionsType.Nullbeleg)

            ' A client-initiated log-on opens the same dialog that the KassierWechsel button opens
            ' outside admin mode; this subscription does not depend on the tablet setting.
            AddHandler Me.Client.AutoStartBenutzerLogOn, Sub()
                                                             Me.KassierWechselDialog()
                                                         End Sub

            ' A fresh KassaSperreViewModel is built for every lock request, so no state carries
            ' over from an earlier lock dialog.
            AddHandler Me.Client.ShowKassaSperre, Sub()
                                                      Dim VM As New KassaSperreViewModel(Me.Client)
                                                      Me.KassaSperreDialog(VM)
                                                  End Sub


            ' These four handlers are attached here only when TabletModusHochformat is off.
            ' After this, the PropertyChanged handler below switches
            ' them on and off.
            If Not Me.Client.EinstellungenKassa.TabletModusHochformat Then
                ' AddressOf on the same instance method yields equal delegates, which is what lets
                ' the RemoveHandler calls below detach exactly these subscriptions.
                AddHandler Me.Client.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigenChanged
                AddHandler Me.Client.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
                AddHandler Me.Client.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahmeAnzeigenChanged
                AddHandler Me.Client.AusgabeWertgutschein.AnzeigenChanged, AddressOf OnAusgabeWertgutscheinAnzeigenChanged
            End If

            ' Reacts only to changes of TabletModusHochformat. True detaches the four dialog
            ' handlers and false attaches them, so in portrait tablet mode the AnzeigenChanged
            ' events of these four client parts open no dialog from this view model. RemoveHandler
            ' on a delegate that is not attached does nothing.
            AddHandler Me.Client.EinstellungenKassa.PropertyChanged, Sub(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
                                                                         If e.PropertyName.Equals("TabletModusHochformat") Then
                                                                             If Me.Client.EinstellungenKassa.TabletModusHochformat Then

                                                                                 RemoveHandler Me.Client.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigenChanged
                                                                                 RemoveHandler Me.Client.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
                                                                                 RemoveHandler Me.Client.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahmeAnzeigenChanged
                                                                                 RemoveHandler Me.Client.AusgabeWertgutschein.AnzeigenChanged, AddressOf OnAusgabeWertgutscheinAnzeigenChanged

                                                                             Else

                                                                                 ' These are the same four pairs as in the
                                                                                 ' constructor and the remove branch. The three lists
                                                                                 ' must stay identical, or a handler left out of one
                                                                                 ' would stay attached or detached after a mode
                                                                                 ' switch.
                                                                                 AddHandler Me.Client.Tagesabschluss.AnzeigenChanged, AddressOf OnTagesabschlussAnzeigenChanged
                                                                                 AddHandler Me.Client.WechselGeld.AnzeigenChanged, AddressOf OnWechselgeldAnzeigenChanged
                                                                                 AddHandler Me.Client.BarEinlageEntnahme.AnzeigenChanged, AddressOf OnBarEinlageEntnahmeAnzeigenChanged
                                                                                 AddHandler Me.Client.AusgabeWertgutschein.AnzeigenChanged, AddressOf OnAusgabeWertgutscheinAnzeigenChanged
                                                                             End If

                                                                         End If
                                                                     End Sub

        End Sub
#End Region

#Region " Properties "

        ''' <summary>
        ''' Set in the constructor to the same client the base class receives.
        ''' </summary>
        Private _objPOSClient As POSClientBase = Nothing

        ''' <summary>
        ''' Holds the change-money dialog's view model between the show and hide notifications of
        ''' WechselGeld.AnzeigenChanged, so the hide case can close exactly that dialog. It is
        ''' Nothing while no such dialog from this class is open.
        ''' </summary>
        Private _objWechselgeldViewModel As WechselgeldViewModel


        ''' <summary>
        ''' This and the following command properties are plain backing-field wrappers. Their
        ''' setters raise no change notification, so replacing a command after a view has read it is
        ''' not announced by this class.
        ''' </summary>
        Private _BonAbschlussCommand As FunktionsCommand
        Public Property BonAbschlussCommand() As FunktionsCommand
            Get
                Return _BonAbschlussCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _BonAbschlussCommand = value
            End Set
        End Property

        Private _GesamtRabattBetragCommand As FunktionsCommand
        Public Property GesamtRabattBetragCommand() As FunktionsCommand
            Get
                Return _GesamtRabattBetragCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _GesamtRabattBetragCommand = value
            End Set
        End Property

        Private _GesamtRabattProzentCommand As FunktionsCommand
        Public Property GesamtRabattProzentCommand() As FunktionsCommand
            Get
                Return _GesamtRabattProzentCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _GesamtRabattProzentCommand = value
            End Set
        End Property

        Private _BonParkenCommand As FunktionsCommand
        Public Property BonParkenCommand() As FunktionsCommand
            Get
                Return _BonParkenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _BonParkenCommand = value
            End Set
        End Property

        Private _GeparktenBonAufnehmenCommand As FunktionsCommand
        Public Property GeparktenBonAufnehmenCommand() As FunktionsCommand
            Get
                Return _GeparktenBonAufnehmenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _GeparktenBonAufnehmenCommand = value
            End Set
        End Property

        Private _BonWiederholenCommand As FunktionsCommand
        Public Property BonWiederholenCommand() As FunktionsCommand
            Get
                Return _BonWiederholenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _BonWiederholenCommand = value
            End Set
        End Property

        Private _BonAbbruchCommand As FunktionsCommand
        Public Property BonAbbruchCommand() As FunktionsCommand
            Get
                Return _BonAbbruchCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _BonAbbruchCommand = value
            End Set
        End Property

        Private _KassenEinstellungenCommand As FunktionsCommand
        Public Property KassenEinstellungenCommand() As FunktionsCommand
            Get
                Return _KassenEinstellungenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KassenEinstellungenCommand = value
            End Set
        End Property

        Private _AdminSettingsCommand As FunktionsCommand
        Public Property AdminSettingsCommand() As FunktionsCommand
            Get
                Return _AdminSettingsCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _AdminSettingsCommand = value
            End Set
        End Property

        Private _KassierWechselCommand As FunktionsCommand
        Public Property KassierWechselCommand() As FunktionsCommand
            Get
                Return _KassierWechselCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KassierWechselCommand = value
            End Set
        End Property

        Private _KeyboardAnzeigenCommand As FunktionsCommand
        Public Property KeyboardAnzeigenCommand() As FunktionsCommand
            Get
                Return _KeyboardAnzeigenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KeyboardAnzeigenCommand = value
            End Set
        End Property

        Private _SchliessenCommand As FunktionsCommand
        Public Property SchliessenCommand() As FunktionsCommand
            Get
                Return _SchliessenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _SchliessenCommand = value
            End Set
        End Property

        Private _FensterAusblendenCommand As FunktionsCommand
        Public Property FensterAusblendenCommand() As FunktionsCommand
            Get
                Return _FensterAusblendenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _FensterAusblendenCommand = value
            End Set
        End Property

        Private _ProgrammbendenCommand As FunktionsCommand
        Public Property ProgrammbendenCommand() As FunktionsCommand
            Get
                Return _ProgrammbendenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _ProgrammbendenCommand = value
            End Set
        End Property

        Private _SchliessenDropDownCommand As FunktionsCommand
        Public Property SchliessenDropDownCommand() As FunktionsCommand
            Get
                Return _SchliessenDropDownCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _SchliessenDropDownCommand = value
            End Set
        End Property

        Private _SettingsDropDownCommand As FunktionsCommand
        Public Property SettingsDropDownCommand() As FunktionsCommand
            Get
                Return _SettingsDropDownCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _SettingsDropDownCommand = value
            End Set
        End Property

        Private _KontaktsucheCommand As FunktionsCommand
        Public Property KontaktsucheCommand() As FunktionsCommand
            Get
                Return _KontaktsucheCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KontaktsucheCommand = value
            End Set
        End Property

        Private _KassaSperreCommand As FunktionsCommand
        Public Property KassaSperreCommand() As FunktionsCommand
            Get
                Return _KassaSperreCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KassaSperreCommand = value
            End Set
        End Property

        Private _LadeOeffnenCommand As FunktionsCommand
        Public Property LadeOeffnenCommand() As FunktionsCommand
            Get
                Return _LadeOeffnenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _LadeOeffnenCommand = value
            End Set
        End Property

        Private _LieferscheineAuswaehlenCommand As FunktionsCommand
        Public Property LieferscheineAuswaehlenCommand() As FunktionsCommand
            Get
                Return _LieferscheineAuswaehlenCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _LieferscheineAuswaehlenCommand = value
            End Set
        End Property

        Private _KundenNotizCommand As FunktionsCommand
        Public Property KundenNotizCommand() As FunktionsCommand
            Get
                Return _KundenNotizCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _KundenNotizCommand = value
            End Set
        End Property

        Private _BareinlagenEntnahmeCommand As FunktionsCommand
        Public Property BareinlagenEntnahmeCommand() As FunktionsCommand
            Get
                Return _BareinlagenEntnahmeCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _BareinlagenEntnahmeCommand = value
            End Set
        End Property

        'Eigener Command für einen Wertgutschein
        Private _WertgutscheinCommand As FunktionsCommand
        ''' <summary>
        ''' Fed by FunktionsType.Wertgutschein. Outside admin mode, FunktionAusfuehren runs
        ''' CheckTagesabschluss before asking the client to show the voucher output.
        ''' </summary>
        Public Property WertgutscheinCommand() As FunktionsCommand
            Get
                Return _WertgutscheinCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _WertgutscheinCommand = value
            End Set
        End Property

#End Region

#Region " Funktionen "
        Private _TagesabschlussCommand As FunktionsCommand

        ''' <summary>
        ''' Day-closing (Z-Bon) button. Outside admin mode it only calls TagesabschlussAnzeigen; the
        ''' dialog itself is opened by OnTagesabschlussAnzeigenChanged when that handler is
        ''' attached.
        ''' </summary>
        Public Property TagesabschlussCommand() As FunktionsCommand
            Get
                Return _TagesabschlussCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _TagesabschlussCommand = value
            End Set
        End Property

        Private _NullbelegCommand As FunktionsCommand

        ''' <summary>
        ''' Zero-receipt button. A press closes the settings popup and is then forwarded to the
        ''' client, in admin mode as well.
        ''' </summary>
        Public Property NullbelegCommand() As FunktionsCommand
            Get
                Return _NullbelegCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _NullbelegCommand = value
            End Set
        End Property

        ''' <summary>
        ''' X-Bon: the interim report, the day journal with the current target cash printed without
        ''' closing the day (the Z-Bon is the day closing, TagesabschlussCommand).
        ''' </summary>
        Public Property XBonCommand As New Command(AddressOf XBonDrucken)

        ''' <summary>
        ''' The settings popup's hidden entries close it.
        ''' </summary>
        Public Property ClosePopupCommand As New Command(AddressOf ClosePopup)

        ''' <summary>
        ''' Builds the interim report in three ordered steps: clear the cash-level journal, add the
        ''' target cash level once the awaited query returns, then print. It goes straight to
        ''' TagesjournalDrucken and never calls TagesabschlussAnzeigen.
        ''' </summary>
        Private Async Sub XBonDrucken()
            ' Clearing first keeps repeated X-Bon prints from stacking older Kassastand entries in
            ' the journal.
            Me.Client.Tagesabschluss.JournalKassastand.Clear()
            ' The item is added only after GetKassastand completes, so the printed value is the
            ' one returned by this call.
            Me.Client.Tagesabschluss.AddTagesabschlussItem("Kassastand (Soll)", Await Me.Client.GetKassastand())
            Me.Client.Tagesabschluss.TagesjournalDrucken()
        End Sub

        ''' <summary>
        ''' Only lowers the client flag that SettingsDropDown raises in FunktionAusfuehren.
        ''' </summary>
        Private Sub ClosePopup()
            Me.Client.SettingsPopupMenue_Open = False
        End Sub

        ''' <summary>
        ''' Change-money button. Outside admin mode, a press only calls WechselgeldAnzeigen; the
        ''' dialog comes from OnWechselgeldAnzeigenChanged.
        ''' </summary>
        Private _WechselgeldCommand As FunktionsCommand

        Public Property WechselgeldCommand() As FunktionsCommand
            Get
                Return _WechselgeldCommand
            End Get
            Set(ByVal value As FunktionsCommand)
                _WechselgeldCommand = value
            End Set
        End Property

        ''' <summary>
        ''' Dispatches by Funktion.Type through an ordered If chain, where the first matching branch
        ''' wins. The first nine branches require AdminModus to be off. In admin mode those types
        ''' fall through the whole chain to the base implementation: for example, KassierWechsel
        ''' then reaches MyBase instead of opening the cashier dialog. The popup branches and
        ''' BonAbbruch apply in both modes.
        ''' </summary>
        Protected Overrides Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(ByVal Funktion As T)

            If Not Me.Client.AdminModus And Funktion.Type = FunktionsType.KassierWechsel Then

                Me.KassierWechselDialog()

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.Kontaktsuche Then
                Dim VM As KontaktsucheViewModel

                ' A new customer-search client is created per press and handed to the view model.
                ' The dialog is awaited, so this call finishes only after it closes.
                VM = New KontaktsucheViewModel(Me.Client.CreateKundeSuchenClient)
                Await Me.KontaktsucheDialog(VM)

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.KundenNotiz Then
                Dim VM As KundenNotizenViewModel

                VM = New KundenNotizenViewModel(Me.Client)
                Await Me.KundenNotizDialog(VM)

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.BareinlageBarentnahme Then
                ' Only raises the client-side show request. The dialog appears through
                ' OnBarEinlageEntnahmeAnzeigenChanged, and not at all while portrait tablet mode
                ' has that handler detached.
                Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeAnzeigen()

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.Wechselgeld Then
                Me.Client.WechselGeld.WechselgeldAnzeigen()

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.Tagesabschluss Then
                Me.Client.Tagesabschluss.TagesabschlussAnzeigen()

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.Wertgutschein Then
                ' The day-closing check runs before the voucher output is requested, on every
                ' voucher press.
                Me.Client.CheckTagesabschluss(False)
                Me.Client.OnAusgabeWertgutschein(OptionContext.Anzeigen)

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.BonWiederholen Then
                Me.BonWiederholenDialog()

            ElseIf Not Me.Client.AdminModus And Funktion.Type = FunktionsType.LieferscheineAuswaehlen Then

                ' Delivery notes need a customer: when none is set, the contact search is shown
                ' first and awaited.
                If Me.Client.Kunde Is Nothing Then

                    Dim VM As KontaktsucheViewModel
                    VM = New KontaktsucheViewModel(Me.Client.CreateKundeSuchenClient)
                    Await Me.KontaktsucheDialog(VM)
                End If

                ' Client.Kunde is checked again after the search, because the search can end
                ' without a customer; the selection opens only if one is set by then. When a
                ' customer was already set, the search is skipped.
                If Not Me.Client.Kunde Is Nothing Then
                    Me.LieferscheineAuswaehlenDialog()
                End If


            ElseIf Funktion.Type = FunktionsType.FensterSchliessenDropDown Then
                ' Only opens the close popup. The actual close, hide or quit comes from one of its
                ' entries, which the next branch handles.
                Me.Client.ClosePopupMenue_Open = True
            ElseIf Funktion.Type = FunktionsType.FensterSchliessen Or Funktion.Type = FunktionsType.FensterAusblenden Or Funktion.Type = FunktionsType.ProgrammBeenden Then
                ' The popup flag is lowered before the client runs the function, so it is already
                ' cleared while the client closes, hides or quits.
                Me.Client.ClosePopupMenue_Open = False
                Await Me.Client.FunktionAusfuehren(Funktion)
            ElseIf Funktion.Type = FunktionsType.SettingsDropDown Then
                Me.Client.SettingsPopupMenue_Open = True
            ElseIf Funktion.Type = FunktionsType.AdminSettings Or Funktion.Type = FunktionsType.KassenEinstellungen Or Funktion.Type = FunktionsType.Nullbeleg Then
                ' The settings popup follows the same pattern: close it, then forward
                ' AdminSettings, KassenEinstellungen or Nullbeleg to the client.
                Me.Client.SettingsPopupMenue_Open = False
                Await Me.Client.FunktionAusfuehren(Funktion)

            ElseIf Funktion.Type = FunktionsType.BonAbbruch Then
                ' Cancelling the receipt discards its positions, so it reaches the base handling
                ' only after a Yes. A No leaves the receipt untouched.
                If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?") Then
                    MyBase.FunktionAusfuehren(Of T)(Funktion)
                End If

            Else
                ' Every other type, plus the nine guarded types when in admin mode, goes to the
                ' base implementation.
                MyBase.FunktionAusfuehren(Of T)(Funktion)
            End If

        End Sub

        ''' <summary>
        ''' Attached only outside portrait tablet mode. It acts only when Anzeigen is true, opening
        ''' a new dialog with a fresh view model each time; a false value is ignored here, unlike in
        ''' the change-money handler.
        ''' </summary>
        Private Async Sub OnBarEinlageEntnahmeAnzeigenChanged(ByVal Sender As Object, e As System.EventArgs)
            If Me.Client.BarEinlageEntnahme.Anzeigen Then
                Await DialogWindow.ShowDialogWindow(New BareinlageBarentnahmeViewModel(Me.Client),
                                                New BareinlageBarentnahmeView(), False)

            End If
        End Sub
        ''' <summary>
        ''' Voucher counterpart of the handler above: it opens a fresh voucher dialog when
        ''' AusgabeWertgutschein.Anzeigen is true and ignores false.
        ''' </summary>
        Private Async Sub OnAusgabeWertgutscheinAnzeigenChanged(sender As Object, e As EventArgs)
            If Me.Client.AusgabeWertgutschein.Anzeigen Then
                Await DialogWindow.ShowDialogWindow(New WertgutscheinViewModel(Me.Client),
                                                New WertgutscheinView(), False)
            End If
        End Sub

        ''' <summary>
        ''' The only handler that also reacts to Anzeigen turning false. It closes the dialog it
        ''' opened itself, so the client can hide the change-money dialog without user input.
        ''' </summary>
        Private Async Sub OnWechselgeldAnzeigenChanged(sender As Object, e As EventArgs)
            If Me.Client.WechselGeld.Anzeigen Then

                ' The view model is stored before the dialog is awaited, so a hide notification
                ' that arrives while the dialog is still open can find and close it.
                Me._objWechselgeldViewModel = New WechselgeldViewModel(Me.Client)
                Await DialogWindow.ShowDialogWindow(Me._objWechselgeldViewModel,
                                                New WechselgeldView(), False)
            ElseIf Not Me.Client.WechselGeld.Anzeigen Then

                ' Nothing here means this handler opened no dialog or has already closed it, so a
                ' hide without a prior show does nothing. Clearing the field keeps a second hide
                ' from closing the same view model again.
                If Not Me._objWechselgeldViewModel Is Nothing Then

                    Me._objWechselgeldViewModel.Close(False)
                    Me._objWechselgeldViewModel = Nothing

                End If
            End If

        End Sub

        ''' <summary>
        ''' Opens the day-closing dialog with a fresh view model whenever Tagesabschluss.Anzeigen is
        ''' true when the event fires.
        ''' </summary>
        Private Async Sub OnTagesabschlussAnzeigenChanged(ByVal sender As Object, e As EventArgs)
            If Me.Client.Tagesabschluss.Anzeigen Then
                Await DialogWindow.ShowDialogWindow(New TagesabschlussViewModel(Me.Client),
                                             New TagesabschlussView(), False)
            End If
        End Sub

        ''' <summary>
        ''' Used only by the ShowKassaSperre event handler. Like the cashier, receipt-repeat and
        ''' delivery-note dialogs, it calls the two-argument form of ShowDialogWindow.
        ''' </summary>
        Private Async Sub KassaSperreDialog(VM As KassaSperreViewModel)
            Await DialogWindow.ShowDialogWindow(VM,
                                            New KassaSperreView)

        End Sub

        ''' <summary>
        ''' Returns a Task rather than being an Async Sub, so FunktionAusfuehren can await the note
        ''' dialog before finishing.
        ''' </summary>
        Private Async Function KundenNotizDialog(VM As KundenNotizenViewModel) As Task
            Await DialogWindow.ShowDialogWindow(VM, New KundenNotizenView, False)
        End Function

        ''' <summary>
        ''' Also returns a Task. The delivery-note branch relies on awaiting it so that Client.Kunde
        ''' is re-read only after the search dialog has closed.
        ''' </summary>
        Private Async Function KontaktsucheDialog(VM As KontaktsucheViewModel) As Task
            Await DialogWindow.ShowDialogWindow(VM, New KundeAuswahlView, True)
        End Function

        ''' <summary>
        ''' An Async Sub, so its callers (the log-on event and the KassierWechsel branch) cannot
        ''' wait for the dialog and continue immediately.
        ''' </summary>
        Private Async Sub KassierWechselDialog()
            Await DialogWindow.ShowDialogWindow(New KassierWechselViewModel(Me.Client), New KassierAuswahlView)

        End Sub

        ''' <summary>
        ''' Creates the receipt-info client first and opens the repeat dialog only after that
        ''' succeeds. A failure in either step is shown to the user, and nothing further runs.
        ''' </summary>
        Private Async Sub BonWiederholenDialog()
            Try

                Dim objBelegClient As POSBelegInfoClient = Await Me.Client.CreatePOSBelegInfoClient(False)

                Await DialogWindow.ShowDialogWindow(New BonWiederholenViewModel(objBelegClient),
                                                     New BonWiederholenView)
            Catch ex As Exception
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Loads receipt info with the flag set to True, and shows an info message instead of the
        ''' dialog when Belege is empty.
        ''' </summary>
        Private Async Sub LieferscheineAuswaehlenDialog()
            Try
                Dim objBelegClient As POSBelegInfoClient = Await Me.Client.CreatePOSBelegInfoClient(True)

                ' On an empty result, the client is disposed here because no view model takes it
                ' over; the message is shown and the method returns before any dialog is built.
                If objBelegClient.Belege.Count = 0 Then
                    objBelegClient.Dispose()
                    MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxInfo("Keine offenen Lieferscheine vorgefunden!")
                    Exit Sub
                End If

                ' With at least one entry, the client is passed to the view model and is not
                ' disposed in this method.
                Await DialogWindow.ShowDialogWindow(New LieferscheineAuswaehlenViewModel(objBelegClient),
                                                    New LieferscheineAuswaehlenView)

            Catch ex As Exception
                ' Errors from loading or from the dialog are reported through ShowException rather
                ' than passed on, since an Async Sub has no caller to receive them.
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub
#End Region

    End Class

End Namespace

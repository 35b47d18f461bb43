Namespace POS.Client

    ''' <summary>
    ''' The register's state and jobs: receipt and positions, keypad input, payments and closing,
    ''' cash jobs, log-on and lock. What the host does (writes, prints, drawer, terminal) goes out
    ''' through SendEventData; data comes through the data hooks the concrete client supplies.
    ''' </summary>
    Partial Public MustInherit Class POSClientBase

        Protected _objNavigationsButtons As INavigationsButtonsCollection
        ''' <summary>
        ''' Reset to zero by NeuerBarverkauf for every new sale; nothing else in this file writes
        ''' it.
        ''' </summary>
        Protected _decGeldAusgangUrspruenglich As Decimal
        ''' <summary>
        ''' Reset to zero together with _decGeldAusgangUrspruenglich whenever a new cash sale
        ''' starts.
        ''' </summary>
        Protected _decSummeBargeldUrsprünglich As Decimal

        ''' <summary>
        ''' Builds every collection before Initialisieren runs, so the screens can bind to them
        ''' while settings are still Nothing. The function-key list exists before
        ''' FunktionsButtonsInitialisieren is called; the user-key list is created only after that
        ''' call.
        ''' </summary>
        Protected Sub New()
            _objFunktionsButtons = New List(Of IFunktionsButton)
            FunktionsButtonsInitialisieren()
            _objBenutzerFunktionsButtons = New List(Of IFunktionsButton)
            _objNavigationsEbeneItems = New ObservableCollection(Of INavigationsEbene)
            _objNavigationsButtons = New NavigationsButtonsCollection
            _objWarengruppenAuswahl = New WarengruppenAuswahl
            _objProduktFotoCollection = New ObjectCollection(Of IProduktFoto)
            _objBankomatKreditkarten = New List(Of IZahlungsmittel)
            _objZahlungsmittelAuswahl = New ObservableCollection(Of IFunktionsButton)
            _objZahlungsmittelAuswahlDictionary = New Dictionary(Of IFunktionsButton, IZahlungsmittel)
            _objBelegArt_AbschlussAuswahl = New ObservableCollection(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
            _objVerkaeuferListe = New ObservableCollection(Of IVerkaeufer)
            ' The read-only wrapper tracks the one list instance in _objVerkaeuferListe, so
            ' Initialisieren refills that list instead of replacing it; a new list would leave the
            ' bound collection stale.
            _objVerkaeuferCollection = New ReadOnlyObservableCollection(Of IVerkaeufer)(_objVerkaeuferListe)
            ' The terminal and park helpers are built here and never replaced, so they exist
            ' before the settings are loaded.
            _objBankomatTerminal = New BankomatTerminal(Me)
            _objParkFunktion = New ParkFunktionSteuerung(Me)
            ' Dispatcher.CurrentDispatcher belongs to the thread running the constructor, so the
            ' client has to be built on the thread that owns the screens.
            _objCurrentDispatcher = Dispatcher.CurrentDispatcher
        End Sub

        ''' <summary>
        ''' Reads the till (settings, sellers, keys, payment cards) through the data hooks and opens
        ''' the first receipt. The host calls it once, before the first screen.
        ''' </summary>
        Public Overridable Sub Initialisieren()
            ' The settings are loaded first because the shared static values set next and the
            ' product viewer both read them.
            EinstellungenKassa = LoadEinstellungenKassa()
            ' These are shared static values: every POSPosition and every formatted receipt line
            ' uses the decimals and settings of the till initialised last.
            POSPosition.EinstellungenKassa = EinstellungenKassa
            POSBelegFormatter.AnzahlKommaMenge = EinstellungenKassa.AnzahlKommaMenge
            POSBelegFormatter.AnzahlKommaPreis = EinstellungenKassa.AnzahlKommaPreis
            _objProduktButtonViewer = New ProduktButtonViewer(EinstellungenKassa.ButtonSize, EinstellungenKassa)
            ' The seller list is cleared before it is refilled, so calling Initialisieren again
            ' does not duplicate entries.
            _objVerkaeuferListe.Clear()
            For Each v In LoadVerkaeufer()
                _objVerkaeuferListe.Add(v)
            Next
            ' The card list and the user keys are also cleared and refilled in place, keeping the
            ' same list objects.
            _objBankomatKreditkarten.Clear()
            _objBankomatKreditkarten.AddRange(LoadBankomatKreditkarten())
            _objBenutzerFunktionsButtons.Clear()
            _objBenutzerFunktionsButtons.AddRange(LoadBenutzerFunktionsButtons())
            NavigationsButtonsLaden()
            ' The day closing, cash movement and option helpers are created only here, so their
            ' properties return Nothing until Initialisieren has run.
            _objTagesabschluss = New Tagesabschluss(Me)
            _objBarEinlageEntnahme = New BarEinlageEntnahme(Me)
            _objOptionen = New OptionenSteuerung(Me)
            ' The key reader is created and its port opened only when key settings exist and their
            ' use is switched on; otherwise KeyManager stays Nothing.
            If EinstellungenKassa.EinstellungenKellnerSchluessel IsNot Nothing AndAlso EinstellungenKassa.KellnerSchluesselVerwenden Then
                _objKeyManager = New LogOnKeyManager(Me)
                _objKeyManager.OpenPort()
            End If
            ' The first receipt must exist before the day check, because SetButtonsEnabled returns
            ' without doing anything while Beleg is Nothing.
            NeuerBarverkauf()
            ' Sets TagAbgeschlossen from the data hook for the business day; a change recomputes
            ' the key states.
            CheckTagesabschluss(False)
            ' As after the admin mode: the first visible navigation key shows its products.
            If Not EinstellungenKassa.TabletModusHochformat AndAlso VisibleNavigationsButtons.Count > 0 Then AktuellerNavigationsButton = VisibleNavigationsButtons.First()
        End Sub

#Region "Data hooks"

        ''' <summary>
        ''' Product groups, their tree (WarengruppenAuswahl) and the navigation keys.
        ''' </summary>
        Protected MustOverride Sub NavigationsButtonsLaden()

        ''' <summary>
        ''' Called once by Initialisieren; the result also feeds the shared POSPosition and
        ''' formatter settings.
        ''' </summary>
        Protected MustOverride Function LoadEinstellungenKassa() As IEinstellungenKassa
        Protected MustOverride Function LoadVerkaeufer() As IEnumerable(Of IVerkaeufer)
        Protected MustOverride Function LoadBankomatKreditkarten() As IEnumerable(Of IZahlungsmittel)
        Protected MustOverride Function LoadBenutzerFunktionsButtons() As IEnumerable(Of IFunktionsButton)
        ''' <summary>
        ''' Products for a typed text: number, "?text", EAN, "group|number", price-list prefix.
        ''' </summary>
        Protected MustOverride Function ProduktSuchen(Eingabetext As String) As IProduktSuchErgebniss
        ''' <summary>
        ''' Called by ProduktAuswahlAktualisieren for any selected level except the overview key.
        ''' </summary>
        Protected MustOverride Function LoadProduktButtons(Ebene As INavigationsEbene) As IEnumerable(Of IProduktButton)
        Friend MustOverride Function LoadTischBereiche() As IEnumerable(Of ITischBereich)
        Friend MustOverride Function LoadGeparkteBons() As IEnumerable(Of IGeparkterBon)
        Public MustOverride ReadOnly Property DataServiceClient As IPOSDataServiceClient
        ''' <summary>
        ''' The target cash that the day closing shows, awaited in OnTagesabschluss.
        ''' </summary>
        Public MustOverride Function GetKassastand() As Task(Of Decimal)
        ''' <summary>
        ''' Asked at start-up and again right before a day closing is booked, for the business day
        ''' from Tagesdatum.
        ''' </summary>
        Public MustOverride Function GetTagBereitsAbgeschlossen(Datum As Date) As Boolean
        ''' <summary>
        ''' KassaSperreAufheben waits on this task's Result when unlocking in admin mode.
        ''' </summary>
        Public MustOverride Function GetAdmin() As Task(Of IVerkaeufer)
        Public MustOverride Function GetPOSBelegInfo(Lieferscheine As Boolean, Kunde As IKundeSuchergebnis, Datum As Date, BelegartInfo As BelegartInfo) As Task(Of IEnumerable(Of IPOSBelegInfo))
        Protected MustOverride Function LoadKundenNotizen(KundenID As Long) As String
        Public MustOverride Function GetLeerzeilenLaufkundschaft() As Task(Of Integer)
        Public MustOverride Function GetNavigationsButtonKassaDataItems() As Task(Of IEnumerable(Of INavigationsButtonKassaDataItem))
        Protected Friend MustOverride Sub OnNavigationsButtonsAdminModus(KassaDataItems As List(Of INavigationsButtonKassaDataItem), Filiallager As List(Of IFiliallager), Belegkreise As List(Of IKassaBelegkreis))
        ''' <summary>
        ''' Hands a job to the host (receipt writes, prints, drawer, terminal).
        ''' </summary>
        Protected Friend MustOverride Sub OnSendEventData(DataType As EventDataType, Data As Object)
        ''' <summary>
        ''' Writes one line of text to the till's log.
        ''' </summary>
        Public MustOverride Sub WritePOSLog(Text As String)

#End Region

#Region "Owned objects"

        ''' <summary>
        ''' Stays Nothing unless the key reader is configured; Schliessen and KeyManager users have
        ''' to allow for that.
        ''' </summary>
        Private _objKeyManager As LogOnKeyManager
        ''' <summary>
        ''' Created on first read of TABLETViewSteuerung.
        ''' </summary>
        Private _objTABLETViewSteuerung As TABLETViewSteuerung
        Private _objAdminViewSteuerung As AdminViewEingabeSteuerung
        ''' <summary>
        ''' Created on first read of Directories, with no link to the client.
        ''' </summary>
        Private _objDirectories As Directories
        ''' <summary>
        ''' Assigned in Initialisieren; Nothing before it.
        ''' </summary>
        Private _objTagesabschluss As Tagesabschluss
        Private _objWechselGeld As WechselGeld
        Private _objBarEinlageEntnahme As BarEinlageEntnahme
        Private _objAusgabeWertgutschein As AusgabeWertgutschein
        ''' <summary>
        ''' Set once in the constructor and never replaced.
        ''' </summary>
        Private ReadOnly _objBankomatTerminal As BankomatTerminal
        Private ReadOnly _objParkFunktion As ParkFunktionSteuerung
        Private ReadOnly _objCurrentDispatcher As Dispatcher

        ''' <summary>
        ''' Nothing when key log-on is not configured.
        ''' </summary>
        Public ReadOnly Property KeyManager As LogOnKeyManager
            Get
                Return _objKeyManager
            End Get
        End Property

        Public ReadOnly Property TABLETViewSteuerung As TABLETViewSteuerung
            Get
                ' Created on first read and kept for the client's lifetime.
                If _objTABLETViewSteuerung Is Nothing Then _objTABLETViewSteuerung = New TABLETViewSteuerung(Me)
                Return _objTABLETViewSteuerung
            End Get
        End Property

        Public ReadOnly Property AdminViewSteuerung As AdminViewEingabeSteuerung
            Get
                ' Created on first read and kept; it gets the client as its owner.
                If _objAdminViewSteuerung Is Nothing Then _objAdminViewSteuerung = New AdminViewEingabeSteuerung(Me)
                Return _objAdminViewSteuerung
            End Get
        End Property

        Public ReadOnly Property Directories As Directories
            Get
                If _objDirectories Is Nothing Then _objDirectories = New Directories()
                Return _objDirectories
            End Get
        End Property

        ''' <summary>
        ''' Nothing until Initialisieren has run.
        ''' </summary>
        Public ReadOnly Property Tagesabschluss As Tagesabschluss
            Get
                Return _objTagesabschluss
            End Get
        End Property

        ''' <summary>
        ''' Made on first use (its screen values are WPF types).
        ''' </summary>
        Public ReadOnly Property WechselGeld As WechselGeld
            Get
                If _objWechselGeld Is Nothing Then _objWechselGeld = New WechselGeld(Me)
                Return _objWechselGeld
            End Get
        End Property

        ''' <summary>
        ''' Nothing until Initialisieren has run.
        ''' </summary>
        Public ReadOnly Property BarEinlageEntnahme As BarEinlageEntnahme
            Get
                Return _objBarEinlageEntnahme
            End Get
        End Property

        Public ReadOnly Property AusgabeWertgutschein As AusgabeWertgutschein
            Get
                ' Created on first read; OnAusgabeWertgutschein and BelegAbschliessen reach it
                ' through this property.
                If _objAusgabeWertgutschein Is Nothing Then _objAusgabeWertgutschein = New AusgabeWertgutschein(Me)
                Return _objAusgabeWertgutschein
            End Get
        End Property

        Public ReadOnly Property BankomatTerminal As BankomatTerminal
            Get
                Return _objBankomatTerminal
            End Get
        End Property

        Public ReadOnly Property ParkFunktion As ParkFunktionSteuerung
            Get
                Return _objParkFunktion
            End Get
        End Property

        ''' <summary>
        ''' The dispatcher of the thread that built the client.
        ''' </summary>
        Public ReadOnly Property CurrentDispatcher As Dispatcher
            Get
                Return _objCurrentDispatcher
            End Get
        End Property

#End Region

#Region "Sign-on, lock, state"

        ''' <summary>
        ''' Backing field for the settings; SetButtonsEnabled and Tagesdatum check it for Nothing.
        ''' </summary>
        Private _objEinstellungenKassa As IEinstellungenKassa
        Private _objVerkaeufer As IVerkaeufer
        Private ReadOnly _objVerkaeuferListe As ObservableCollection(Of IVerkaeufer)
        Private ReadOnly _objVerkaeuferCollection As ReadOnlyObservableCollection(Of IVerkaeufer)
        Private _booKeyManagerAnmeldung As Boolean
        Private _booTagAbgeschlossen As Boolean
        Private _booAdminModus As Boolean
        ''' <summary>
        ''' Editing is allowed by default; BelegAbschliessen turns it off and NeuerBarverkauf turns
        ''' it back on.
        ''' </summary>
        Private _booBelegbearbeitungErlaubt As Boolean = True
        Private _booKeyboardAnzeigen As Boolean
        Private _booKeyboardAnzeigenSuche As Boolean

        Public Property EinstellungenKassa As IEinstellungenKassa
            Get
                Return _objEinstellungenKassa
            End Get
            Protected Set(value As IEinstellungenKassa)
                ' The setter is Protected: only the client replaces its own settings.
                SetProperty(_objEinstellungenKassa, value)
            End Set
        End Property

        Public Property Verkaeufer As IVerkaeufer
            Get
                Return _objVerkaeufer
            End Get
            Set(value As IVerkaeufer)
                ' The host and the key states are updated only when the seller really changes; a
                ' log-off sends Nothing as the ID.
                If SetProperty(_objVerkaeufer, value) Then
                    OnSendEventData(EventDataType.VerkaueferChanged, value?.ID)
                    SetButtonsEnabled()
                End If
            End Set
        End Property

        Public ReadOnly Property VerkaeuferCollection As ReadOnlyObservableCollection(Of IVerkaeufer)
            Get
                Return _objVerkaeuferCollection
            End Get
        End Property

        Public Property KeyManagerAnmeldung As Boolean
            Get
                Return _booKeyManagerAnmeldung
            End Get
            Set(value As Boolean)
                ' Only stores the value and reports the change.
                SetProperty(_booKeyManagerAnmeldung, value)
            End Set
        End Property

        ''' <summary>
        ''' The log-on dialog (or the key) is done: without a seller nothing may be booked.
        ''' </summary>
        Public Sub LogOnDialogClosed(abgebrochen As Boolean)
            ' The host receives True when the dialog was confirmed and False when it was
            ' cancelled.
            OnSendEventData(EventDataType.LogonDialogClosed, Not abgebrochen)
            ' Cancelling closes the till only when nobody is logged on; with a seller already set,
            ' cancelling keeps the till open.
            If abgebrochen AndAlso Verkaeufer Is Nothing Then Schliessen(ExitMode.KassaSchliessen)
            ' After the first log-on the till asks for the change money (cancelling it closes the till).
            If Not abgebrochen AndAlso _objWechselGeld IsNot Nothing AndAlso _objWechselGeld.Initialisierung Then
                _objWechselGeld.KassabuchAktiv = EinstellungenKassa.KassabuchVerwenden
                _objWechselGeld.AbfrageMoeglich = True
                OnWechselGeld(OptionContext.Anzeigen)
            End If
            SetButtonsEnabled()
        End Sub

        Public Event AutoStartBenutzerLogOn As Action
        ''' <summary>
        ''' Lets outside code raise the auto log-on event.
        ''' </summary>
        Public Sub RaiseEvent_AutoStartBenutzerLogOn()
            RaiseEvent AutoStartBenutzerLogOn()
        End Sub

        Public Event ShowKassaSperre As Action

        Public Sub KassaSperren()
            ' The host is told first, with the seller's ID or Nothing, and then the lock screen is
            ' requested.
            OnSendEventData(EventDataType.KassaSperren, Verkaeufer?.ID)
            RaiseEvent ShowKassaSperre()
        End Sub

        ''' <summary>
        ''' Unlocks with the seller's password, or with the administrator's when admin is set.
        ''' </summary>
        Public Function KassaSperreAufheben(code As String, admin As Boolean) As Boolean
            ' With admin set, the administrator comes from the data hook and its task is waited
            ' on. Otherwise the logged-on seller is used. With no user found, the result is False.
            Dim Berechtigt As IVerkaeufer = If(admin, GetAdmin().Result, Verkaeufer)
            ' String.Equals is an ordinal, case-sensitive comparison.
            Return Berechtigt IsNot Nothing AndAlso String.Equals(Berechtigt.Kennwort, code)
        End Function

        Public Function EinstellungNotizblockAufrufSpeichern() As Task
            ' With no seller there is nothing to store, and an already completed task is returned.
            If Verkaeufer Is Nothing Then Return Task.FromResult(0)
            ' Stores the seller's notepad setting through the data service.
            Return DataServiceClient.EinstellungNotizblockAufrufSpeichern(Verkaeufer.ID, Verkaeufer.Einstellungen.NotizblockEinblenden)
        End Function

        ''' <summary>
        ''' The business day; before TagesendeStunde it is still the day before.
        ''' </summary>
        Public ReadOnly Property Tagesdatum As Date
            Get
                ' Example: with TagesendeStunde at 4, a sale at 02:30 belongs to the previous
                ' calendar day and a sale at 04:00 belongs to the current one. Without settings,
                ' the calendar date is used.
                Dim Jetzt = Date.Now
                If EinstellungenKassa IsNot Nothing AndAlso Jetzt.Hour < EinstellungenKassa.TagesendeStunde Then Return Jetzt.Date.AddDays(-1)
                Return Jetzt.Date
            End Get
        End Property

        Public Property TagAbgeschlossen As Boolean
            Get
                Return _booTagAbgeschlossen
            End Get
            Set(value As Boolean)
                ' A change to the closed-day flag recomputes which keys may be used.
                If SetProperty(_booTagAbgeschlossen, value) Then SetButtonsEnabled()
            End Set
        End Property

        Public Sub CheckTagesabschluss(Meldung As Boolean)
            ' The answer comes from the data hook, not from the cached flag.
            TagAbgeschlossen = GetTagBereitsAbgeschlossen(Tagesdatum)
        End Sub

        Public Property AdminModus As Boolean
            Get
                Return _booAdminModus
            End Get
            Set(value As Boolean)
                ' OnAdminModusChanged runs only when the mode really changes.
                If SetProperty(_booAdminModus, value) Then OnAdminModusChanged()
            End Set
        End Property

        ''' <summary>
        ''' Created once per client when the instance is built, with the client as owner.
        ''' </summary>
        Public ReadOnly Property Sicherheitseinrichtung As ISicherheitseinrichtung = New Sicherheitseinrichtung(Me)

        Public Property BasicKassa As Boolean
        Public Property ErweitertesModul As Boolean
        Public Property MobilerScanner As Boolean
        Public Property TestAndy As Boolean
        ' The screens bind their pop-up menus to these.
        Private _booClosePopupMenue_Open As Boolean
        Public Property ClosePopupMenue_Open As Boolean
            Get
                Return _booClosePopupMenue_Open
            End Get
            Set(value As Boolean)
                SetProperty(_booClosePopupMenue_Open, value)
            End Set
        End Property

        Private _booKassaPopupMenue_Open As Boolean
        Public Property KassaPopupMenue_Open As Boolean
            Get
                Return _booKassaPopupMenue_Open
            End Get
            Set(value As Boolean)
                SetProperty(_booKassaPopupMenue_Open, value)
            End Set
        End Property

        Private _booSettingsPopupMenue_Open As Boolean
        Public Property SettingsPopupMenue_Open As Boolean
            Get
                Return _booSettingsPopupMenue_Open
            End Get
            Set(value As Boolean)
                SetProperty(_booSettingsPopupMenue_Open, value)
            End Set
        End Property

        Private _booParkenPopupMenu As Boolean
        Public Property ParkenPopupMenu As Boolean
            Get
                Return _booParkenPopupMenu
            End Get
            Set(value As Boolean)
                SetProperty(_booParkenPopupMenu, value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 50 unless the host sets another value.
        ''' </summary>
        Public Property String_Max_Length As Integer = 50

        ''' <summary>
        ''' BelegAbschliessen sets this to False and NeuerBarverkauf sets it back to True.
        ''' </summary>
        Public Property Belegbearbeitung_erlaubt As Boolean
            Get
                Return _booBelegbearbeitungErlaubt
            End Get
            Set(value As Boolean)
                SetProperty(_booBelegbearbeitungErlaubt, value)
            End Set
        End Property

        Public Property KeyboardAnzeigen As Boolean
            Get
                Return _booKeyboardAnzeigen
            End Get
            Set(value As Boolean)
                SetProperty(_booKeyboardAnzeigen, value)
            End Set
        End Property

        Public Property KeyboardAnzeigenSuche As Boolean
            Get
                Return _booKeyboardAnzeigenSuche
            End Get
            Set(value As Boolean)
                SetProperty(_booKeyboardAnzeigenSuche, value)
            End Set
        End Property

        Public Function GetSettingsDropDownEnabled() As Boolean
            ' With nobody logged on, the settings menu stays available; otherwise the seller needs
            ' either the settings right or the configuration right.
            Return Verkaeufer Is Nothing OrElse Verkaeufer.Einstellungen.EinstellungenEnabled OrElse Verkaeufer.Einstellungen.KonfigmodusEnabled
        End Function

        Public Sub SetButtonsEnabled()
            ' Nothing happens before the first receipt and the settings exist, which is why
            ' Initialisieren opens a receipt before anything depends on the key states.
            If Beleg Is Nothing OrElse EinstellungenKassa Is Nothing Then Exit Sub
            ' The fixed and user-defined keys are treated alike, each enabled by FunktionErlaubt.
            ' ToList takes a snapshot, so the loop works on the keys as they were when it started.
            For Each b In _objFunktionsButtons.Concat(_objBenutzerFunktionsButtons).ToList()
                b.Enabled = FunktionErlaubt(b)
            Next
        End Sub

        Public Sub ShowSettings()
            OnSendEventData(EventDataType.ShowSettings, Nothing)
        End Sub

        Public Sub Schliessen(Mode As ExitMode)
            ' The key reader's port is closed, if there is one, before the host is asked to close
            ' the window. The mode is passed as its Integer value.
            _objKeyManager?.ClosePort()
            OnSendEventData(EventDataType.FensterSchliessen, CInt(Mode))
        End Sub

#End Region

#Region "Input"

        ''' <summary>
        ''' Starts empty, not Nothing, because the input code calls Trim and Contains on it.
        ''' </summary>
        Private _strEingabeText As String = String.Empty
        Private _strEingabeTitel As String
        Private _enmAktuelleEingabeFunktion As FunktionsType = FunktionsType.ProduktEingeben

        Public Event SetFocusEingabeText As EventHandler(Of EventArgs)

        Public Property EingabeText As String
            Get
                Return _strEingabeText
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string. The refresh event fires only when the text
                ' really changed.
                If SetProperty(_strEingabeText, If(value, String.Empty)) Then RaiseEvent EingabeTextRefreshed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property EingabeTitel As String
            Get
                Return _strEingabeTitel
            End Get
            Set(value As String)
                SetProperty(_strEingabeTitel, value)
            End Set
        End Property

        ''' <summary>
        ''' A plain value with no change notification.
        ''' </summary>
        Public Property EingabeSuchparameterFuerArtikelgruppen As String

        Public Property AktuelleEingabeFunktion As FunktionsType
            Get
                Return _enmAktuelleEingabeFunktion
            End Get
            Set(value As FunktionsType)
                If SetProperty(_enmAktuelleEingabeFunktion, value) Then
                    Dim Button = GetFunktionsButton(value)
                    ' The title joins the matching function key's header and text with a space;
                    ' with no key for the function, the title is cleared.
                    EingabeTitel = If(Button Is Nothing, Nothing, Button.HeaderText & " " & Button.Text)
                    ' The read-only twin reads the same field, so its change is raised by hand.
                    OnPropertyChanged(NameOf(AktuelleEingabeFunktion_Readonly))
                End If
            End Set
        End Property

        Public ReadOnly Property AktuelleEingabeFunktion_Readonly As FunktionsType
            Get
                Return _enmAktuelleEingabeFunktion
            End Get
        End Property

        Public Event EingabeTextRefreshed As EventHandler

        ''' <summary>
        ''' In the closing and in the value inputs the next key replaces the whole text.
        ''' </summary>
        Public ReadOnly Property SelectFullText As Boolean
            Get
                ' True throughout the closing, or in any input other than product input.
                Return Abschluss OrElse AktuelleEingabeFunktion <> FunktionsType.ProduktEingeben
            End Get
        End Property

        ''' <summary>
        ''' True when the typed character is refused: number inputs take digits, one decimal
        ''' separator and a leading minus; product and text inputs take everything.
        ''' </summary>
        Public Function HandledKey(Zeichen As String) As Boolean
            Select Case AktuelleEingabeFunktion
                ' Product, text and keyboard inputs accept any character; only the other functions
                ' check for numbers.
                Case FunktionsType.ProduktEingeben, FunktionsType.TextEingeben, FunktionsType.KeyboardAnzeigen
                    Return False
            End Select
            Return HandledKeyWithoutFunktion(Zeichen)
        End Function

        Public Function HandledKeyWithoutFunktion(Zeichen As String) As Boolean
            ' A null or empty character is never refused.
            If String.IsNullOrEmpty(Zeichen) Then Return False
            ' A minus is refused only when the text already holds one; its position in the text is
            ' not checked here.
            If Zeichen = "-" Then Return EingabeText.Contains("-")
            ' Comma and dot count as the same separator: after "1,5", a "." is refused.
            If Zeichen = "," OrElse Zeichen = "." Then Return EingabeText.Contains(",") OrElse EingabeText.Contains(".")
            ' A multi-character string is accepted only if every character is a digit: "12" passes
            ' and "1a" is refused.
            Return Not Zeichen.All(AddressOf Char.IsDigit)
        End Function

        Public Function HandleKeyInteger(Zeichen As String) As Boolean
            ' Unlike HandledKeyWithoutFunktion, minus and separators are refused too; an empty
            ' string is accepted.
            Return Not String.IsNullOrEmpty(Zeichen) AndAlso Not Zeichen.All(AddressOf Char.IsDigit)
        End Function

        Public Sub RaiseEventSetFocusEingabeText()
            RaiseEvent SetFocusEingabeText(Me, EventArgs.Empty)
        End Sub

        Public Function EingabeTextIsDecimal() As Boolean
            Dim d As Decimal
            ' Decimal.TryParse uses the current culture, so the accepted separator follows the
            ' system settings.
            Return Decimal.TryParse(EingabeText, d)
        End Function

        ''' <summary>
        ''' Drops what is not a number from the input of a number field.
        ''' </summary>
        Public Sub Check_Eingabetext_IsValid()
            Select Case AktuelleEingabeFunktion
                ' Only the number functions are cleaned; text and product inputs are left as
                ' typed.
                Case FunktionsType.MengeEingeben, FunktionsType.PreisEingeben, FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent,
                     FunktionsType.GesamtRabattBetrag, FunktionsType.GesamtRabattProzent, FunktionsType.Zahlungsmittel
                    ' Only the last character is dropped, once per call. Example: "12a" becomes
                    ' "12". A lone "-" is kept so a negative value can be typed.
                    If EingabeText <> String.Empty AndAlso EingabeText <> "-" AndAlso Not EingabeTextIsDecimal() Then EingabeText = EingabeText.Substring(0, EingabeText.Length - 1)
            End Select
        End Sub

        ''' <summary>
        ''' Confirms the input for the current input function; an empty product input finishes the
        ''' current position.
        ''' </summary>
        Public Async Function EingabeBestaetigen() As Task
            ' Leading and trailing blanks are ignored when deciding and searching.
            Dim Text = EingabeText.Trim()
            Select Case AktuelleEingabeFunktion
                Case FunktionsType.ProduktEingeben
                    If Text = String.Empty Then
                        ' Enter on an empty product input books the line being entered, if
                        ' PositionAbschliessen finds it complete.
                        PositionAbschliessen()
                        Exit Select
                    End If
                    ' The search runs on the thread pool; the method continues on the caller's
                    ' context once the search is done.
                    Dim Ergebnis = Await Task.Run(Function() ProduktSuchen(Text))
                    ' A missing result or missing list is treated as no hits.
                    Dim Produkte = If(Ergebnis?.ProduktButtons, Enumerable.Empty(Of IProduktButton)()).ToList()
                    ' A single hit is taken whatever its type. With several hits, the first
                    ' product whose number equals the text (ignoring case) wins. Example: "100"
                    ' with hits "100" and "1000" books "100".
                    Dim Treffer = If(Produkte.Count = 1, Produkte(0), Produkte.FirstOrDefault(Function(p) p.Type = ProduktButtonType.Produkt AndAlso String.Equals(p.Nummer, Text, StringComparison.OrdinalIgnoreCase)))
                    If Treffer IsNot Nothing Then
                        EingabeText = String.Empty
                        Await ProduktButtonGewaehlt(Treffer)
                    ElseIf Produkte.Count = 0 Then
                        CacheContainer.UIFunctions.ShowMessageBoxError($"Kein Produkt zu ""{Text}"" gefunden!")
                    Else
                        ' Several hits with no exact number: the text is cleared and the hits are
                        ' shown as keys to choose from.
                        EingabeText = String.Empty
                        ProduktButtonViewer.Clear()
                        ProduktButtonViewer.AddProduktButtons(Produkte)
                    End If
                Case FunktionsType.Zahlungsmittel
                    ' In the payment input, Enter pays the typed amount, or the open amount when
                    ' nothing is typed.
                    EingabeZahlungUebernehmen()
                Case Else
                    ' An empty value input does nothing and keeps the function.
                    If Text = String.Empty Then Exit Select
                    EingabeTextUebernehmen(AktuelleEingabeFunktion, True)
                    EingabeText = String.Empty
                    ' After a value is taken, input returns to products, except during the
                    ' closing, where the function is kept.
                    If Not Abschluss Then AktuelleEingabeFunktion = FunktionsType.ProduktEingeben
            End Select
            SetButtonsEnabled()
        End Function

        ''' <summary>
        ''' Puts the typed value into the current position (quantity, price, text, discount) or the
        ''' receipt (total discount).
        ''' </summary>
        Public Sub EingabeTextUebernehmen(Funktion As FunktionsType, Abschliessen As Boolean)
            Dim Wert As Decimal
            ' The parse happens once; on a failed parse the number functions leave everything
            ' unchanged, while text input still takes the raw text.
            Dim IstZahl = Decimal.TryParse(EingabeText, Wert)
            Dim Position = AktuellePosition
            Select Case Funktion
                Case FunktionsType.MengeEingeben
                    ' A quantity is set only on a parsed number and an existing current position;
                    ' zero and negative values pass.
                    If IstZahl AndAlso Position IsNot Nothing Then Position.Menge = Wert
                Case FunktionsType.PreisEingeben
                    If IstZahl AndAlso Position IsNot Nothing Then
                        Position.Preis = Wert
                        ' A typed price also marks the price as present, which
                        ' PositionIstVollstaendig needs.
                        Position.PreisVorhanden = True
                    End If
                Case FunktionsType.TextEingeben
                    If Position IsNot Nothing Then
                        Position.Text = EingabeText
                        ' A fresh input line with no product and no price becomes a text-only
                        ' line.
                        If Position.PlatzhalterNeu AndAlso Position.ProduktID = 0 AndAlso Not Position.Preis.HasValue Then Position.NurText = True
                    End If
                Case FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent
                    If IstZahl Then
                        ' While on the input line, the discount goes to the last booked position
                        ' instead, and Position is switched to it so the change is reported for
                        ' that position.
                        Dim Ziel = If(Position IsNot Nothing AndAlso Position.PlatzhalterNeu, LetztePosition(), Position)
                        If Ziel IsNot Nothing Then
                            Ziel.RabattArt = If(Funktion = FunktionsType.PositionsRabattProzent, RabattArt.Prozent, RabattArt.Betrag)
                            Ziel.RabattSatz = Wert
                            Position = Ziel
                        End If
                    End If
                Case FunktionsType.GesamtRabattBetrag, FunktionsType.GesamtRabattProzent
                    If IstZahl Then
                        ' The total discount goes on the receipt itself; the current position is
                        ' still reported below if there is one.
                        Beleg.RabattArt = If(Funktion = FunktionsType.GesamtRabattProzent, RabattArt.Prozent, RabattArt.Betrag)
                        Beleg.RabattSatz = Wert
                    End If
            End Select
            ' The host is told about the touched position even when nothing was parsed.
            If Position IsNot Nothing Then OnPositionChanged(Position)
            ' With Abschliessen, a text-only input line is booked at once; fixed-value keys pass
            ' False so they never book it.
            If Abschliessen AndAlso Position IsNot Nothing AndAlso Position.PlatzhalterNeu AndAlso Position.NurText Then PositionAbschliessen()
        End Sub

#End Region

#Region "Receipt and positions"

        Private _objBeleg As IPOSBeleg
        Private _objAktuellePosition As IPOSPosition
        Private _objKunde As IKundeSuchergebnis
        Private _objSelectedKonto As IKontoAuswahlItem

        Public Event OnNeuerBeleg As EventHandler(Of EventArgs)
        Public Event AktuellePositionChanged As EventHandler(Of EventArgs)

        Public Property Beleg As IPOSBeleg
            Get
                Return _objBeleg
            End Get
            Protected Set(value As IPOSBeleg)
                Dim Alt = _objBeleg
                ' The closing display is reconnected from the old receipt to the new one only when
                ' the receipt really changes.
                If SetProperty(_objBeleg, value) Then AbschlussAnzeigeVerbinden(Alt, value)
            End Set
        End Property

        Public Property AktuellePosition As IPOSPosition
            Get
                Return _objAktuellePosition
            End Get
            Set(value As IPOSPosition)
                ' The change event fires only for a different position.
                If SetProperty(_objAktuellePosition, value) Then RaiseEvent AktuellePositionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Set by BelegWiederholen, cleared by NeuerBarverkauf.
        ''' </summary>
        Public Property Bon_Wiederholung As Boolean
        ''' <summary>
        ''' Set by LieferscheineAbrechnen, cleared by NeuerBarverkauf.
        ''' </summary>
        Public Property Bon_aus_Lieferschein As Boolean
        Public Property Wiederaufnahme As Boolean
        Public Property GutschriftNachdruck As Boolean
        Public Property WiederholenGutschriftAusstellen As Boolean

        Public ReadOnly Property OnAbschlussWertgutschein As Boolean
            Get
                Return _booAbschlussWertgutschein
            End Get
        End Property

        Friend Function Platzhalter() As IPOSPosition
            ' The input line is the receipt's first position flagged PlatzhalterNeu; the result is
            ' Nothing when there is none.
            Return Beleg.Positionen.FirstOrDefault(Function(p) p.PlatzhalterNeu)
        End Function

        Private Function LetztePosition() As IPOSPosition
            ' The last booked position, skipping the input line; Nothing on a receipt without
            ' bookings.
            Return Beleg.Positionen.LastOrDefault(Function(p) Not p.PlatzhalterNeu)
        End Function

        ''' <summary>
        ''' Starts a new cash sale: an empty receipt with its input line, no customer, no payments.
        ''' </summary>
        Public Sub NeuerBarverkauf()
            ' Replacing Beleg also reconnects the closing display through the setter.
            Beleg = New POSBeleg()
            ' The customer is cleared, so a receipt started here never carries the previous
            ' customer.
            Kunde = Nothing
            Bon_Wiederholung = False
            Bon_aus_Lieferschein = False
            Wiederaufnahme = False
            _booAbschlussWertgutschein = False
            ' The saved values from the last sale are reset with the other flags.
            _decGeldAusgangUrspruenglich = 0D
            _decSummeBargeldUrsprünglich = 0D
            Belegbearbeitung_erlaubt = True
            Abschluss = False
            AbschlussFertig = False
            ' The text is cleared before the function is switched back, and the current position
            ' ends up on the new receipt's input line.
            EingabeText = String.Empty
            AktuelleEingabeFunktion = FunktionsType.ProduktEingeben
            AktuellePosition = Platzhalter()
            ' The host is told first, then the new-receipt event is raised, and the key states are
            ' recomputed last.
            OnSendEventData(EventDataType.NeuerBarverkauf, Nothing)
            RaiseEvent OnNeuerBeleg(Me, EventArgs.Empty)
            SetButtonsEnabled()
        End Sub

        ''' <summary>
        ''' A product key: a group opens its level, a product fills the input line and is booked.
        ''' </summary>
        Public Async Function ProduktButtonGewaehlt(Button As IProduktButton) As Task
            If Button Is Nothing Then Exit Function
            ' A group key pushes a new level onto the navigation path and selects it; no product
            ' is booked.
            If Button.Type = ProduktButtonType.Warengruppe Then
                Dim Ebene As New NavigationsEbene(Button)
                NavigationsEbeneItems.Add(Ebene)
                SelectedNavigationsEbene = Ebene
                Exit Function
            End If
            ' Keys that are neither group nor product are ignored, as is a receipt without an
            ' input line.
            If Button.Type <> ProduktButtonType.Produkt Then Exit Function
            Dim Position = Platzhalter()
            If Position Is Nothing Then Exit Function
            ' The quantity already on the input line is kept; a zero quantity becomes 1.
            Dim Menge = If(Position.Menge = 0D, 1D, Position.Menge)
            ' A number typed before a product key is its quantity: typing "3" and then a product
            ' books 3 of it and clears the text. CDec uses the current culture, like the check
            ' before it.
            If AktuelleEingabeFunktion = FunktionsType.ProduktEingeben AndAlso EingabeTextIsDecimal() Then
                Menge = CDec(EingabeText)
                EingabeText = String.Empty
            End If
            Position.NurText = False
            Position.ProduktID = Button.DatensatzID
            Position.ProduktNummer = Button.Nummer
            Position.Text = Button.Bezeichnung
            Position.Menge = Menge
            Position.Preis = Button.Preis
            Position.PreisVorhanden = True
            ' The host sees the filled input line before PositionAbschliessen copies it into a
            ' booked position.
            OnSendEventData(EventDataType.ProduktAuswaehlen, Position)
            PositionAbschliessen()
            ' Awaiting a completed task keeps the method's Task signature; no work is deferred.
            Await Task.FromResult(0)
        End Function

        Public Sub ProduktAuswahlAktualisieren()
            If ProduktButtonViewer Is Nothing Then Exit Sub
            ' The viewer is emptied even when no level is selected, leaving it blank.
            ProduktButtonViewer.Clear()
            If SelectedNavigationsEbene Is Nothing Then Exit Sub
            ' The overview navigation key shows the group overview buttons instead of loading
            ' products from the data hook.
            If SelectedNavigationsEbene.Type = NavigationsEbeneType.NavigationsButton AndAlso SelectedNavigationsEbene.NavigationsButton.Type = NavigationsButtonType.Uebersicht Then
                ProduktButtonViewer.AddProduktButtons(WarengruppenAuswahl.GetWarengruppenUebersichtButtons())
            Else
                ProduktButtonViewer.AddProduktButtons(LoadProduktButtons(SelectedNavigationsEbene))
            End If
        End Sub

        Public Function PositionIstVollstaendig() As Boolean
            Dim p = Platzhalter()
            If p Is Nothing Then Return False
            ' A text-only line needs just text. Any other line needs text, a price value and a
            ' non-zero quantity, so a negative quantity counts as complete.
            If p.NurText Then Return Not String.IsNullOrEmpty(p.Text)
            Return Not String.IsNullOrEmpty(p.Text) AndAlso p.Preis.HasValue AndAlso p.Menge <> 0D
        End Function

        ''' <summary>
        ''' Books the input line as a position of the receipt and clears the input line.
        ''' </summary>
        Public Sub PositionAbschliessen()
            Dim Eingabe = Platzhalter()
            ' An incomplete line is left untouched without any message.
            If Eingabe Is Nothing OrElse Not PositionIstVollstaendig() Then Exit Sub
            ' The values are copied into a new position, so the input line object stays on the
            ' receipt and is reused for the next entry.
            Dim Neu As New POSPosition With {.ProduktID = Eingabe.ProduktID, .ProduktNummer = Eingabe.ProduktNummer, .Text = Eingabe.Text,
                .Menge = Eingabe.Menge, .Preis = Eingabe.Preis, .PreisVorhanden = Eingabe.PreisVorhanden, .PreisEinheit = Eingabe.PreisEinheit,
                .RabattArt = Eingabe.RabattArt, .RabattSatz = Eingabe.RabattSatz, .KontoID = Eingabe.KontoID,
                .ArtikelgruppenID = Eingabe.ArtikelgruppenID, .UntergruppenID = Eingabe.UntergruppenID}
            ' The text-only flag is not in the initialiser, so it is copied separately.
            If Eingabe.NurText Then Neu.NurText = True : Neu.Text = Eingabe.Text
            Beleg.AddPosition(Neu)
            ' PosIndex is one-based: a position that AddPosition places at list index 2 gets 3.
            Neu.PosIndex = Beleg.Positionen.IndexOf(Neu) + 1
            ' Once the input line is reset, the current position goes back to it and product input
            ' resumes.
            Eingabe.ResetPlatzhalter()
            AktuellePosition = Eingabe
            AktuelleEingabeFunktion = FunktionsType.ProduktEingeben
            OnSendEventData(EventDataType.PositionAbschliessen, Neu)
            SetButtonsEnabled()
        End Sub

        Public Sub OnPositionChanged(Position As IPOSPosition)
            OnSendEventData(EventDataType.PositionChanged, Position)
            ' The host and any binding to AktuellePosition are both told about the change.
            OnPropertyChanged(NameOf(AktuellePosition))
        End Sub

        Public Sub OnPositionLoeschen(Position As IPOSPosition)
            ' The input line cannot be deleted, and Nothing is ignored.
            If Position Is Nothing OrElse Position.PlatzhalterNeu Then Exit Sub
            Beleg.RemovePosition(Position)
            ' After a deletion, the selection moves to the input line.
            AktuellePosition = Platzhalter()
            OnSendEventData(EventDataType.PositionLoeschen, Position)
            SetButtonsEnabled()
        End Sub

        ''' <summary>
        ''' One more or one less of the current position (the last one while on the input line).
        ''' </summary>
        Public Sub MengePlusMinus(plus As Boolean, minus As Boolean)
            ' While on the input line, the last booked position is changed. Text-only lines have
            ' no quantity to change.
            Dim Position = If(AktuellePosition Is Nothing OrElse AktuellePosition.PlatzhalterNeu, LetztePosition(), AktuellePosition)
            If Position Is Nothing OrElse Position.NurText Then Exit Sub
            ' No bound is applied: a quantity of 1 less one gives 0, and 0 less one gives -1.
            If plus Then Position.Menge += 1D
            If minus Then Position.Menge -= 1D
            OnSendEventData(EventDataType.MengePlusMinus, Position)
        End Sub

        Public Sub SelectNextPosition()
            ' IndexOf gives -1 when the current position is not on the receipt, so Next then
            ' selects the first position.
            Dim i = Beleg.Positionen.IndexOf(AktuellePosition)
            If i < Beleg.Positionen.Count - 1 Then AktuellePosition = Beleg.Positionen(i + 1)
        End Sub

        Public Sub SelectPreviousPosition()
            Dim i = Beleg.Positionen.IndexOf(AktuellePosition)
            ' With an index of -1 or 0, nothing changes.
            If i > 0 Then AktuellePosition = Beleg.Positionen(i - 1)
        End Sub

        Public Property SelectedKonto As IKontoAuswahlItem
            Get
                Return _objSelectedKonto
            End Get
            Set(value As IKontoAuswahlItem)
                SetProperty(_objSelectedKonto, value)
            End Set
        End Property

        ''' <summary>
        ''' The revenue accounts offered by the account dialog: the data access hands them to the user-defined keys.
        ''' </summary>
        Public ReadOnly Property Konten As IEnumerable(Of IKontoAuswahlItem)
            Get
                ' Takes the account list of the first concrete FunktionsButton among the user keys
                ' that has one; Nothing when none does.
                Return BenutzerFunktionsButtons.OfType(Of FunktionsButton).Select(Function(b) b.Konten).FirstOrDefault(Function(k) k IsNot Nothing)
            End Get
        End Property

        Public Sub KontoGewaehlt(ID As Long)
            OnSendEventData(EventDataType.KontoGewaehlt, ID)
        End Sub

        Public Sub SelectedKontoUebernehmen()
            ' Needs both a selected account and a current position.
            If SelectedKonto Is Nothing OrElse AktuellePosition Is Nothing Then Exit Sub
            AktuellePosition.KontoID = SelectedKonto.ID
            KontoGewaehlt(SelectedKonto.ID)
        End Sub

        ''' <summary>
        ''' A user-defined key: VAT/account, a fixed discount or a fixed total discount.
        ''' </summary>
        Public Sub BenutzerdefinierteFunktionAusfuehren(Button As IFunktionsButton)
            Select Case Button.Type
                Case FunktionsType.PositionsRabattProzent, FunktionsType.PositionsRabattBetrag, FunktionsType.GesamtRabattProzent, FunktionsType.GesamtRabattBetrag
                    ' A fixed discount key writes its value as text and runs the normal input path
                    ' without booking. ToString and TryParse both use the current culture, so the
                    ' value survives the round trip.
                    If Button.UserDataDecimalValue.HasValue Then
                        EingabeText = Button.UserDataDecimalValue.Value.ToString()
                        EingabeTextUebernehmen(Button.Type, False)
                        EingabeText = String.Empty
                    End If
                Case FunktionsType.MWSt, FunktionsType.KontoWaehlen
                    ' Tax and account keys put their stored ID on the current position and tell
                    ' the host.
                    If Button.UserDataLongValue.HasValue AndAlso AktuellePosition IsNot Nothing Then
                        AktuellePosition.KontoID = Button.UserDataLongValue.Value
                        KontoGewaehlt(AktuellePosition.KontoID)
                    End If
                Case Else
                    ' Any other user key just switches the input function.
                    AktuelleEingabeFunktion = Button.Type
            End Select
        End Sub

        Public Sub OnBelegAbschlussChanged()
            OnSendEventData(EventDataType.BelegAbschlussChanged, Beleg)
        End Sub

#End Region

#Region "Customer"

        Public Property Kunde As IKundeSuchergebnis
            Get
                Return _objKunde
            End Get
            Set(value As IKundeSuchergebnis)
                SetProperty(_objKunde, value)
            End Set
        End Property

        ''' <summary>
        ''' Takes a customer for the receipt; a delivery block is refused unless Erzwingen.
        ''' </summary>
        Public Sub KundeAuswaehlen(Kunde As IKundeSuchergebnis, Erzwingen As Boolean)
            ' Passing Nothing removes the customer and is never refused.
            If Kunde IsNot Nothing AndAlso Kunde.Liefersperre AndAlso Not Erzwingen Then
                CacheContainer.UIFunctions.ShowMessageBoxError("Für diesen Kunden besteht eine Liefersperre!")
                Exit Sub
            End If
            ' Me.Kunde is needed because the parameter hides the property.
            Me.Kunde = Kunde
            SetButtonsEnabled()
        End Sub

        Public Function CreateKundeSuchenClient() As KundeSuchenClient
            Return New KundeSuchenClient(Me)
        End Function

        Public Function GetKundenNotizen() As Task
            If Kunde Is Nothing Then Return Task.FromResult(0)
            ' The notes are loaded on the thread pool and written onto the customer object, keyed
            ' by its Nummer.
            Return Task.Run(Sub() Kunde.Notizen = LoadKundenNotizen(Kunde.Nummer))
        End Function

        Public Function KundenNotizenSpeichern() As Task
            If Kunde Is Nothing Then Return Task.FromResult(0)
            ' With no customer there is nothing to store, and a completed task is returned.
            Return DataServiceClient.KundenNotizenSpeichern(Kunde.Nummer, Kunde.Notizen)
        End Function

#End Region

#Region "Payment and closing"

        Private _objAktuellesZahlungsmittel As IZahlungsmittel
        Private _objSelectedZahlungsmittelButton As IFunktionsButton
        Private _objSelectedBelegArt As IFunktionsButton_BelegArt_AbschlussAuswahl

        Public Property AktuellesZahlungsmittel As IZahlungsmittel
            Get
                Return _objAktuellesZahlungsmittel
            End Get
            Private Set(value As IZahlungsmittel)
                SetProperty(_objAktuellesZahlungsmittel, value)
            End Set
        End Property

        Public Sub SetAktuellesZahlungsmittel(Zahlungsmittel As IZahlungsmittel)
            AktuellesZahlungsmittel = Zahlungsmittel
            ' Changing the means of payment also updates the training-booking state.
            SetTrainingsbuchungEnabledState()
        End Sub

        Public ReadOnly Property ZahlungsmittelAuswahl As ObservableCollection(Of IFunktionsButton)
            Get
                Return _objZahlungsmittelAuswahl
            End Get
        End Property

        Public ReadOnly Property BelegArt_AbschlussAuswahl As ObservableCollection(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
            Get
                Return _objBelegArt_AbschlussAuswahl
            End Get
        End Property

        Public Property SelectedZahlungsmittelButton As IFunktionsButton
            Get
                Return _objSelectedZahlungsmittelButton
            End Get
            Set(value As IFunktionsButton)
                SetProperty(_objSelectedZahlungsmittelButton, value)
            End Set
        End Property

        Public Property SelectedBelegArt_AbschlussAuswahl As IFunktionsButton_BelegArt_AbschlussAuswahl
            Get
                Return _objSelectedBelegArt
            End Get
            Set(value As IFunktionsButton_BelegArt_AbschlussAuswahl)
                If SetProperty(_objSelectedBelegArt, value) Then
                    ' Clearing the selection falls back to Rechnung. The second-copy text depends
                    ' on the type, so its change is raised too.
                    If Beleg IsNot Nothing Then Beleg.Belegart = If(value Is Nothing, BelegArtType.Rechnung, value.BelegArtType)
                    OnPropertyChanged(NameOf(TextAbschlussZweitdruck))
                End If
            End Set
        End Property

        ''' <summary>
        ''' A payment key: it becomes the current means of payment; a typed amount is paid with it.
        ''' </summary>
        Public Sub ZahlungsmittelAuswaehlen(Button As IFunktionsButton)
            Dim Zahlungsmittel As IZahlungsmittel = Nothing
            ' A key that is not in the payment dictionary is ignored.
            If Button Is Nothing OrElse Not _objZahlungsmittelAuswahlDictionary.TryGetValue(Button, Zahlungsmittel) Then Exit Sub
            SelectedZahlungsmittelButton = Button
            SetAktuellesZahlungsmittel(Zahlungsmittel)
            ' A typed amount is paid at once with the chosen means.
            If EingabeText <> String.Empty Then EingabeZahlungUebernehmen()
        End Sub

        ''' <summary>
        ''' Pays the typed amount (the open amount when nothing is typed) with the current means; a
        ''' card payment starts the terminal and is booked when the host reports its answer.
        ''' </summary>
        Public Sub EingabeZahlungUebernehmen()
            If AktuellesZahlungsmittel Is Nothing Then Exit Sub
            Dim Betrag As Decimal
            ' Text that does not parse, including empty text, pays the receipt's open amount.
            If Not Decimal.TryParse(EingabeText, Betrag) Then Betrag = Beleg.OffenerBetrag
            ' A card payment books nothing yet: the amount goes to the host, the terminal timer
            ' starts, and booking waits for BankomatZahlungErgebnis.
            If AktuellesZahlungsmittel.Type = ZahlungsmittelType.PaymentTerminal Then
                EingabeText = String.Empty
                BankomatTerminal.StartTimer()
                OnSendEventData(EventDataType.ButtonBankomatZahlungStarten, Betrag)
                Exit Sub
            End If
            ' AddZahlung receives the running total for this type. Example: 20 already paid in
            ' cash plus a typed 30 passes 50.
            Dim Bisher = Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = AktuellesZahlungsmittel.Type).Sum(Function(z) z.Betrag)
            Beleg.AddZahlung(Bisher + Betrag, AktuellesZahlungsmittel.Bezeichnung, AktuellesZahlungsmittel.Type)
            EingabeText = String.Empty
            OnBelegAbschlussChanged()
            SetButtonsEnabled()
        End Sub

        Public Sub ZahlungenZuruecksetzen(Alle As Boolean)
            ' Works on a missing receipt too. Only with Alle is the card-payment flag cleared as
            ' well.
            Beleg?.RemoveZahlungen()
            BankomatStornoVorhanden = False
            If Alle Then BankomatZahlungVorhanden = False
        End Sub

        Public ReadOnly Property ZahlungsAbschlussMoeglich As Boolean
            Get
                ' Needs a receipt and a current means of payment whose type is not None.
                Return Beleg IsNot Nothing AndAlso AktuellesZahlungsmittel IsNot Nothing AndAlso AktuellesZahlungsmittel.Type <> ZahlungsmittelType.None
            End Get
        End Property

        Public Sub SetZahlungsmittelButtonEnabledState()
            For Each b In _objZahlungsmittelAuswahlDictionary
                ' Once a card payment exists, the terminal keys are disabled; every other key is
                ' enabled again.
                b.Key.Enabled = Not (b.Value.Type = ZahlungsmittelType.PaymentTerminal AndAlso BankomatZahlungVorhanden)
            Next
        End Sub

        Public Sub ZahlungsmittelBankomatAusblenden()
            For Each b In _objZahlungsmittelAuswahlDictionary.Where(Function(z) z.Value.Type = ZahlungsmittelType.PaymentTerminal)
                b.Key.Visible = False
            Next
        End Sub

        Public Sub BelegAbschlussartLieferscheinAusblenden()
            ' ToList is needed because removing from the collection while enumerating it would
            ' throw.
            For Each b In _objBelegArt_AbschlussAuswahl.Where(Function(z) z.BelegArtType = BelegArtType.Lieferschein).ToList()
                _objBelegArt_AbschlussAuswahl.Remove(b)
            Next
        End Sub

        Public Property BankomatZahlungenHasChanges As Boolean
            Get
                Return _booBankomatZahlungenHasChanges
            End Get
            Set(value As Boolean)
                SetProperty(_booBankomatZahlungenHasChanges, value)
            End Set
        End Property

        ''' <summary>
        ''' A key of the terminal window (BankomatTerminal.OKButton or CancelButton) for the host.
        ''' </summary>
        Public Sub ButtonBankomatTerminal(Button As Integer)
            ' Cancelling leaves the receipt open instead of waiting for the terminal.
            If Button = BankomatTerminal.CancelButton Then BankomatTerminal.BonAbschlussFertigstellen = False
            OnSendEventData(EventDataType.ButtonBankomatTerminal, Button)
        End Sub

        Public Sub BankomatStornoStarten()
            ' The amount to reverse is the sum of all card payments on the receipt.
            OnSendEventData(EventDataType.ButtonBankomatStornoStarten, GetSummeKarte())
        End Sub

        ''' <summary>
        ''' The host reports the terminal's answer: the card payment is booked (or reversed).
        ''' </summary>
        Public Sub BankomatZahlungErgebnis(Betrag As Decimal, Storno As Boolean)
            If Storno Then
                ' A reversal only sets the flag; no payment line changes here.
                BankomatStornoVorhanden = True
            Else
                ' As with typed payments, the card entry receives the card total so far plus the
                ' new amount.
                Beleg.AddZahlung(GetSummeKarte() + Betrag, New Zahlungsmittel(ZahlungsmittelType.PaymentTerminal).Bezeichnung, ZahlungsmittelType.PaymentTerminal)
                BankomatZahlungVorhanden = True
                BankomatZahlungenHasChanges = True
            End If
            ' The receipt is closed only if the flag is still set; the flag is cleared first, so a
            ' second answer does not close it again.
            If BankomatTerminal.BonAbschlussFertigstellen Then
                BankomatTerminal.BonAbschlussFertigstellen = False
                BelegAbschliessen(ArtAbschluss.StandardAbschluss, False)
            End If
        End Sub

        Private Function GetSummeKarte() As Decimal
            Return Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.PaymentTerminal).Sum(Function(z) z.Betrag)
        End Function

        Public Function GetZahlungBarBetrag() As Decimal
            ' Sums every cash payment line; zero when there is none.
            Return Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Bargeld).Sum(Function(z) z.Betrag)
        End Function

        Public Function GetSummeGutscheine() As Decimal
            ' Counts both voucher kinds together.
            Return Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Gutschein OrElse z.ZahlungsmittelType = ZahlungsmittelType.WertGutschein).Sum(Function(z) z.Betrag)
        End Function

        ''' <summary>
        ''' Cash that stays in the drawer: cash paid less the change given.
        ''' </summary>
        Public Function GetSummeBargeld() As Decimal
            ' Example: 50 paid in cash and change lines summing to 12.30 leave 37.70.
            Dim Retour = Beleg.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Retourgeld).Sum(Function(z) z.Betrag)
            Return GetZahlungBarBetrag() - Retour
        End Function

        ''' <summary>
        ''' The quick closing leaves the last total on the customer display (the host shows it).
        ''' </summary>
        Public Sub SetLetzterGesamtbetrag(Zuruecksetzen As Boolean)
            ' With Zuruecksetzen the host gets 0; otherwise it gets the receipt total.
            OnSendEventData(EventDataType.SummeAnzeigen, If(Zuruecksetzen, 0D, Beleg.GesamtSumme))
        End Sub

        ''' <summary>
        ''' Opens the closing; the quick closing pays the whole amount in cash and closes at once.
        ''' </summary>
        Public Sub AbschlussAnzeigen(Art As ArtAbschluss)
            ' An open complete input line is booked before the closing opens.
            PositionAbschliessen()
            ' The voucher flag is derived from the closing type, so OnAbschlussWertgutschein is
            ' True only in a voucher closing.
            _booAbschlussWertgutschein = (Art = ArtAbschluss.WertgutscheinAbschluss)
            Abschluss = True
            OnSendEventData(EventDataType.AbschlussAnzeigen, CInt(Art))
            ' Only the quick closing finishes right away; every other closing waits for payments.
            If Art = ArtAbschluss.SchnellAbschluss Then BonAbschlussFertigstellen(Art)
        End Sub

        ''' <summary>
        ''' Closes the receipt: the host writes and prints it (BelegAbschliessen, after the voucher
        ''' sold, AusgabeWertgutschein); the till stays on the closed receipt until the next sale.
        ''' </summary>
        Public Sub BelegAbschliessen(Art As ArtAbschluss, Nullbeleg As Boolean)
            ' A voucher closing first saves the voucher itself through OnAusgabeWertgutschein.
            If Art = ArtAbschluss.WertgutscheinAbschluss Then OnAusgabeWertgutschein(OptionContext.Speichern)
            ' A zero receipt replaces the current receipt with a fresh one; NeuerBarverkauf also
            ' clears the customer, so the host receives no customer for it.
            If Nullbeleg Then
                NeuerBarverkauf()
                Beleg.BelegInfo = "Nullbeleg"
            End If
            ' The receipt type comes from the selected closing key, with Rechnung when none is
            ' chosen.
            OnSendEventData(EventDataType.BelegAbschliessen, New BelegAbschlussDaten With {
                .Beleg = Beleg, .Art = Art, .Nullbeleg = Nullbeleg, .Kunde = Kunde, .Verkaeufer = Verkaeufer,
                .Belegart = If(SelectedBelegArt_AbschlussAuswahl Is Nothing, BelegArtType.Rechnung, SelectedBelegArt_AbschlussAuswahl.BelegArtType),
                .Tagesdatum = Tagesdatum})
            ' After the closing, editing is locked and the till stays on this receipt until
            ' NeuerBarverkauf.
            Belegbearbeitung_erlaubt = False
            AbschlussFertig = True
            SetButtonsEnabled()
        End Sub

        Public Sub ZweitschriftDrucken()
            OnSendEventData(EventDataType.ZweitschriftDrucken, Beleg)
        End Sub

        Public Sub LadeOffnen()
            OnSendEventData(EventDataType.LadeOffnen, Nothing)
        End Sub

        Public Sub KellnerAusdruck()
            OnSendEventData(EventDataType.KellnerAusdruck, Beleg)
        End Sub

#End Region

#Region "Receipts, day closing, cash jobs"

        Public Async Function CreatePOSBelegInfoClient(Lieferscheine As Boolean) As Task(Of POSBelegInfoClient)
            Dim Client As New POSBelegInfoClient(Me, Lieferscheine)
            ' The client is initialised before it is handed out.
            Await Client.Initialize()
            Return Client
        End Function

        Public Function BelegWiederholen(Beleg As IPOSBelegInfo) As Task
            ' The repeat flag is set before the host receives the receipt ID.
            Bon_Wiederholung = True
            OnSendEventData(EventDataType.BelegWiederholen, Beleg.BelegID)
            Return Task.FromResult(0)
        End Function

        Public Function BelegStornieren(BelegID As Long) As Task
            OnSendEventData(EventDataType.BelegStornieren, BelegID)
            Return Task.FromResult(0)
        End Function

        Public Function LieferscheineAbrechnen(BelegIDs As IEnumerable(Of Long)) As Task
            Bon_aus_Lieferschein = True
            ' ToArray hands the host a fixed copy of the IDs.
            OnSendEventData(EventDataType.LieferscheineAbrechnen, BelegIDs.ToArray())
            Return Task.FromResult(0)
        End Function

        Public Sub BelegNachdruck(Beleg As IPOSBelegInfo)
            ' Voucher receipts reprint as a voucher, unmarked receipts as a second copy, and every
            ' other mark as a cash movement.
            Select Case CType(Beleg.Kennzeichen, POSBelegKennzeichen)
                Case POSBelegKennzeichen.Wertgutschein
                    OnSendEventData(EventDataType.AusgabeWertgutscheinNachdruck, Beleg.BelegID)
                Case POSBelegKennzeichen.None
                    OnSendEventData(EventDataType.ZweitschriftDrucken, Beleg.BelegID)
                Case Else
                    OnSendEventData(EventDataType.BarEinlageEntnahmeNachdruck, Beleg.BelegID)
            End Select
        End Sub

        Public Function Schnellparken(Verkaeufer As IVerkaeufer) As Task
            ' The input line is booked first; an empty receipt is not parked.
            PositionAbschliessen()
            If Beleg.AnzahlPositionen = 0 Then Return Task.FromResult(0)
            OnSendEventData(EventDataType.Schnellparken, New ParkDaten With {.Beleg = Beleg, .Verkaeufer = Verkaeufer, .Kunde = Kunde})
            ' After handing off the parked receipt, a fresh cash sale starts.
            NeuerBarverkauf()
            Return Task.FromResult(0)
        End Function

        Public Sub GeparktePositionenLoeschen()
            ' Sends the current parked receipt's ID, or Nothing when none is selected.
            OnSendEventData(EventDataType.GeparktePositionenLoeschen, ParkFunktion.AktuellerBon?.ID)
        End Sub

        ''' <summary>
        ''' Day closing: show the target cash (float plus the day's movements), the count, and the
        ''' closing itself, which the host books; a closed day is refused.
        ''' </summary>
        Public Async Sub OnTagesabschluss(Art As ArtTagesabschluss)
            Select Case Art
                Case ArtTagesabschluss.Anzeigen
                    ' The closed flag is refreshed before the screen decides whether its button
                    ' can be used.
                    CheckTagesabschluss(False)
                    Tagesabschluss.JournalKassastand.Clear()
                    ' The target cash comes from the data hook and is kept for the count step and
                    ' the booking.
                    Dim Kassastand = Await GetKassastand()
                    Tagesabschluss.SollKassastand = Kassastand
                    Tagesabschluss.AddTagesabschlussItem("Kassastand (Soll)", Kassastand)
                    Tagesabschluss.KassabuchAktiv = EinstellungenKassa.KassabuchVerwenden
                    Tagesabschluss.ButtonBedienbar = Not TagAbgeschlossen
                    Tagesabschluss.Anzeigen = True
                Case ArtTagesabschluss.IstKassastand
                    ' The count was taken on its own screen: the journal shows both and the closing comes back.
                    Tagesabschluss.JournalKassastand.Clear()
                    Tagesabschluss.AddTagesabschlussItem("Kassastand (Soll)", Tagesabschluss.SollKassastand)
                    Tagesabschluss.AddTagesabschlussItem("Kassastand (Ist)", Tagesabschluss.IstKassastand)
                    Tagesabschluss.Anzeigen = True
                Case ArtTagesabschluss.DruckOptionen
                    ' DruckOptionen and JournalDrucken use the same event type as the booking but
                    ' send other data: the closing settings, or a list copy of the journal.
                    OnSendEventData(EventDataType.Tagesabschluss, Tagesabschluss.EinstellungenTagesabschluss)
                Case ArtTagesabschluss.Durchfuehren
                    ' The data hook is asked again here instead of trusting the cached
                    ' TagAbgeschlossen.
                    If GetTagBereitsAbgeschlossen(Tagesdatum) Then
                        CacheContainer.UIFunctions.ShowMessageBoxError("Dieser Tag wurde bereits abgeschlossen.")
                        Exit Sub
                    End If
                    OnSendEventData(EventDataType.Tagesabschluss, New TagesabschlussDaten With {.Tagesdatum = Tagesdatum,
                        .SollKassastand = Tagesabschluss.SollKassastand, .IstKassastand = Tagesabschluss.IstKassastand, .Verkaeufer = Verkaeufer})
                    ' After booking, the day counts as closed and the closing key is locked.
                    TagAbgeschlossen = True
                    Tagesabschluss.ButtonBedienbar = False
                Case ArtTagesabschluss.JournalDrucken
                    OnSendEventData(EventDataType.Tagesabschluss, Tagesabschluss.JournalKassastand.ToList())
                Case ArtTagesabschluss.Schliessen
                    Tagesabschluss.Anzeigen = False
            End Select
        End Sub

        Public Sub OnWechselGeld(Context As OptionContext)
            Select Case Context
                ' Reading WechselGeld creates the object if it does not exist yet.
                Case OptionContext.Anzeigen : WechselGeld.Anzeigen = True
                Case OptionContext.Speichern, OptionContext.SpeichernDrucken
                    OnSendEventData(EventDataType.WechselGeld, WechselGeld.Betrag)
                    WechselGeld.Anzeigen = False
                    ' Clearing Initialisierung keeps LogOnDialogClosed from asking for change
                    ' money again.
                    WechselGeld.Initialisierung = False
                Case Else : WechselGeld.Anzeigen = False
            End Select
        End Sub

        ''' <summary>
        ''' False when the movement was refused (the day is closed): the dialog stays open.
        ''' </summary>
        Public Function OnBarEinlageEntnahme(Context As OptionContext) As Boolean
            Select Case Context
                Case OptionContext.Anzeigen : BarEinlageEntnahme.Anzeigen = True
                Case OptionContext.Speichern, OptionContext.SpeichernDrucken
                    ' Unlike the day closing, this uses the cached flag.
                    If TagAbgeschlossen Then
                        CacheContainer.UIFunctions.ShowMessageBoxError("Dieser Tag wurde bereits abgeschlossen.")
                        Return False
                    End If
                    ' A repeat sends the repeat event type. The receipt is printed only with
                    ' SpeichernDrucken.
                    OnSendEventData(If(BarEinlageEntnahme.Bon_Wiederholung, EventDataType.BarEinlageEntnahmeWiederholen, EventDataType.BarEinlageEntnahme),
                                  New BarbewegungDaten With {.ArtBetrag = BarEinlageEntnahme.ArtBetrag, .Betrag = BarEinlageEntnahme.Betrag,
                                  .Text = BarEinlageEntnahme.Text, .Drucken = (Context = OptionContext.SpeichernDrucken), .Tagesdatum = Tagesdatum})
                    BarEinlageEntnahme.Anzeigen = False
                Case Else : BarEinlageEntnahme.Anzeigen = False
            End Select
            ' Every path that is not refused returns True, including closing the dialog.
            Return True
        End Function

        Public Sub OnAusgabeWertgutschein(Context As OptionContext)
            Select Case Context
                Case OptionContext.Anzeigen : AusgabeWertgutschein.Anzeigen = True
                Case OptionContext.Speichern, OptionContext.SpeichernDrucken
                    ' Saving sends the amount and count; ArtBetrag and Text are left at their
                    ' defaults.
                    OnSendEventData(If(AusgabeWertgutschein.Bon_Wiederholung, EventDataType.AusgabeWertgutscheinWiederholen, EventDataType.AusgabeWertgutschein),
                                  New BarbewegungDaten With {.Betrag = AusgabeWertgutschein.Betrag, .Anzahl = AusgabeWertgutschein.Anzahl,
                                  .Drucken = (Context = OptionContext.SpeichernDrucken), .Tagesdatum = Tagesdatum})
                    AusgabeWertgutschein.Anzeigen = False
                Case OptionContext.AbschlussAnzeigen
                    ' The voucher is paid on its own closing: the empty receipt's total is its amount.
                    AusgabeWertgutschein.Anzeigen = False
                    ' Setting the total and opening the voucher closing links it to
                    ' BelegAbschliessen, which then saves the voucher with
                    ' OptionContext.Speichern.
                    Beleg.GesamtSumme = AusgabeWertgutschein.Betrag
                    AbschlussAnzeigen(ArtAbschluss.WertgutscheinAbschluss)
                Case Else : AusgabeWertgutschein.Anzeigen = False
            End Select
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' What the host receives with BelegAbschliessen.
    ''' </summary>
    Public Class BelegAbschlussDaten
        ''' <summary>
        ''' The receipt as it stands at closing, or the fresh one for a zero receipt.
        ''' </summary>
        Public Property Beleg As IPOSBeleg
        ''' <summary>
        ''' The closing type passed to BelegAbschliessen.
        ''' </summary>
        Public Property Art As POSClientBase.ArtAbschluss
        ''' <summary>
        ''' The selected closing type, or Rechnung.
        ''' </summary>
        Public Property Belegart As BelegArtType
        Public Property Nullbeleg As Boolean
        ''' <summary>
        ''' Nothing for a zero receipt, since NeuerBarverkauf cleared it.
        ''' </summary>
        Public Property Kunde As IKundeSuchergebnis
        Public Property Verkaeufer As IVerkaeufer
        ''' <summary>
        ''' The business day from Tagesdatum, not the calendar day.
        ''' </summary>
        Public Property Tagesdatum As Date
    End Class

    ''' <summary>
    ''' What the host receives to park a receipt (on a table).
    ''' </summary>
    Public Class ParkDaten
        Public Property Beleg As IPOSBeleg
        Public Property Verkaeufer As IVerkaeufer
        Public Property Kunde As IKundeSuchergebnis
        ''' <summary>
        ''' Schnellparken fills only Beleg, Verkaeufer and Kunde; Bon and UmparkenNach stay Nothing
        ''' there.
        ''' </summary>
        Public Property Bon As IGeparkterBon
        Public Property UmparkenNach As IGeparkterBon
    End Class

    ''' <summary>
    ''' Sent by OnTagesabschluss when the closing is booked, with the target cash and counted cash
    ''' from the closing helper.
    ''' </summary>
    Public Class TagesabschlussDaten
        Public Property Tagesdatum As Date
        Public Property SollKassastand As Decimal
        Public Property IstKassastand As Decimal
        Public Property Verkaeufer As IVerkaeufer
    End Class

    ''' <summary>
    ''' A cash movement for the host: cash in/out (ArtBetrag) or vouchers issued (Anzahl).
    ''' </summary>
    Public Class BarbewegungDaten
        ''' <summary>
        ''' Left at its default for voucher issues.
        ''' </summary>
        Public Property ArtBetrag As ArtBetrag
        Public Property Betrag As Decimal
        ''' <summary>
        ''' Filled only for voucher issues.
        ''' </summary>
        Public Property Anzahl As Integer
        ''' <summary>
        ''' Filled only for cash movements.
        ''' </summary>
        Public Property Text As String
        ''' <summary>
        ''' True only when saving with SpeichernDrucken.
        ''' </summary>
        Public Property Drucken As Boolean
        Public Property Tagesdatum As Date
    End Class

End Namespace

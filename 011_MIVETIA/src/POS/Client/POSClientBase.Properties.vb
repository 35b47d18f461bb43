' Holds the checkout state of the point-of-sale client and rebuilds the checkout button lists when
' that state changes. Setters that use SetProperty do their follow-up work only when it returns
' True, so setting the same value again does nothing extra. InitZahlungsmittel is the central
' step. It refills the payment-method buttons and their lookup dictionary together, selects the
' first payment method, then refills the receipt-type buttons and raises
' ZahlungsmittelInitialized. The factory methods pass this client to the definition clients along
' with the button being edited.
Option Infer On

Imports MIVETIA.POS.Touch

Namespace POS.Client

Partial Public MustInherit Class POSClientBase
    Inherits ClientBase

#Region "Property Declarations"

    Public Event AdminModusChanged As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Admin mode reaches the product button viewer only while a favourite navigation button is
    ''' current and the navigation level holds exactly one item. In every other case it is forced
    ''' off. Either way, the last product button type and product group remembered on
    ''' ProduktButtonDefinitionClient are reset.
    ''' </summary>
    Protected Sub CheckAdminModusProduktbuttons()
        If AktuellerNavigationsButton IsNot Nothing AndAlso AktuellerNavigationsButton.Type = NavigationsButtonType.Favorit AndAlso NavigationsEbeneItems.Count = 1 Then
            ProduktButtonViewer.AdminModus = AdminModus
        Else
            ProduktButtonViewer.AdminModus = False
        End If
        '5343
        ProduktButtonDefinitionClient.LastProduktButtonType = ProduktButtonType.None
        ProduktButtonDefinitionClient.LastProduktButtonWarengruppe = Nothing
    End Sub

    ''' <summary>
    ''' If EditSelectedButton is True, the current navigation button is edited, which may be Nothing
    ''' when none is selected. Otherwise a new, empty NavigationsButton is created. The definition
    ''' client also receives the full button list and the product group selection so it can work
    ''' against them.
    ''' </summary>
    Public Function CreateNavigationsButtonDefinitionClient(EditSelectedButton As Boolean) As NavigationsButtonDefinitionClient
        Dim objNavigationsButton As INavigationsButton = Nothing
        If EditSelectedButton Then
            objNavigationsButton = AktuellerNavigationsButton
        Else
            objNavigationsButton = New NavigationsButton
        End If
        Return New NavigationsButtonDefinitionClient(objNavigationsButton, NavigationsButtons, WarengruppenAuswahl, Me)
    End Function

    Public Function CreateProduktButtonDefinitionClient(ProduktButton As IProduktButton) As ProduktButtonDefinitionClient
        Return New ProduktButtonDefinitionClient(ProduktButton, Me)
    End Function

    Public Function CreateFunktionsButtonDefinitionClient(FunktionsButton As IFunktionsButton) As FunktionsButtonDefinitionClient
        Return New FunktionsButtonDefinitionClient(FunktionsButton, Me)
    End Function

    ''' <summary>
    ''' The settings are passed in by the caller rather than read from this client.
    ''' </summary>
    Public Function CreateWarengruppeDefinitionClient(ProduktButton As IProduktButton, Einstellungen As IEinstellungenKassa) As WarengruppeDefinitionClient
        Return New WarengruppeDefinitionClient(ProduktButton, Einstellungen, Me)
    End Function

    Private _objOptionen As OptionenSteuerung

    Public ReadOnly Property Optionen As OptionenSteuerung
        Get
            Return _objOptionen
        End Get
    End Property

    Private _objProduktButtonViewer As IProduktButtonViewer
    Public ReadOnly Property ProduktButtonViewer As IProduktButtonViewer
        Get
            Return _objProduktButtonViewer
        End Get
    End Property

    Private _objWarengruppenAuswahl As IWarengruppenAuswahl
    Public ReadOnly Property WarengruppenAuswahl As IWarengruppenAuswahl
        Get
            Return _objWarengruppenAuswahl
        End Get
    End Property

    Private _objProduktFotoCollection As IObjectCollection(Of IProduktFoto)
    Public ReadOnly Property ProduktFotoCollection As IObjectCollection(Of IProduktFoto)
        Get
            Return _objProduktFotoCollection
        End Get
    End Property

    ''' <summary>
    ''' InitZahlungsmittel offers this card list in place of the single payment-terminal entry
    ''' whenever the terminal conditions fail.
    ''' </summary>
    Protected _objBankomatKreditkarten As List(Of IZahlungsmittel)

    ''' <summary>
    ''' Maps each generated payment button back to its payment method. It is filled in the same loop
    ''' as _objZahlungsmittelAuswahl, so both always hold the same entries.
    ''' </summary>
    Private _objZahlungsmittelAuswahlDictionary As Dictionary(Of IFunktionsButton, IZahlungsmittel)

    Private _booBankomatStornoVorhanden As Boolean
    Public Property BankomatStornoVorhanden As Boolean
        Get
            Return _booBankomatStornoVorhanden
        End Get
        Set(ByVal Value As Boolean)
            ' InitZahlungsmittel reads this flag both for the terminal entry and for the
            ' delivery-note option, so a change rebuilds both lists and refreshes the enabled
            ' states.
            If SetProperty(_booBankomatStornoVorhanden, Value, "BankomatStornoVorhanden") Then
                InitZahlungsmittel()
                SetButtonsEnabled()
            End If
        End Set
    End Property

    Private _booBankomatZahlungVorhanden As Boolean
    Public Property BankomatZahlungVorhanden As Boolean
        Get
            Return _booBankomatZahlungVorhanden
        End Get
        Set(ByVal Value As Boolean)
            If SetProperty(_booBankomatZahlungVorhanden, Value, "BankomatZahlungVorhanden") Then
                ' Only the change to True hides the terminal payment and the delivery-note option.
                ' Setting the flag back to False does not show them again.
                If Value Then
                    ZahlungsmittelBankomatAusblenden()
                    BelegAbschlussartLieferscheinAusblenden()
                End If
            End If
        End Set
    End Property

    Private _booVorschlagGegenscheinDrucken As Boolean

    Public Property VorschlagGegenscheinDrucken As Boolean
        Get
            Return _booVorschlagGegenscheinDrucken
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_booVorschlagGegenscheinDrucken, Value, "VorschlagGegenscheinDrucken")
        End Set
    End Property

    Private _booZweitschriftGegenscheinDrucken As Boolean

    Public Property ZweitschriftGegenscheinDrucken As Boolean
        Get
            Return _booZweitschriftGegenscheinDrucken
        End Get
        Set(ByVal Value As Boolean)
            If SetProperty(_booZweitschriftGegenscheinDrucken, Value, "ZweitschriftGegenscheinDrucken") Then
                ' The visibility property below depends on this flag, so its change is announced
                ' as well.
                OnPropertyChanged("ZweitschriftGegenscheinDruckenVisibe")
            End If
        End Set
    End Property

    Public ReadOnly Property ZweitschriftGegenscheinDruckenVisibe() As Boolean
        Get
            ' In Visual Basic, AndAlso binds tighter than Or, so this reads as (SchnellAbschluss
            ' AndAlso AusBonSplitten) Or ZweitschriftGegenscheinDrucken. Example: with
            ' SchnellAbschluss False and the flag True, the result is False (hidden).
            If EinstellungenKassa.SchnellAbschluss AndAlso ParkFunktion.AusBonSplitten Or ZweitschriftGegenscheinDrucken Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property TextAbschlussZweitdruck() As String
        Get
            ' With no receipt type selected, the null-conditional comparison yields Nothing, which
            ' the If treats as False, so the text falls back to "Zweitschrift drucken".
            If SelectedBelegArt_AbschlussAuswahl?.BelegArtType = BelegArtType.Lieferschein Then
                Return "Gegenschein drucken"
            Else
                Return "Zweitschrift drucken"
            End If
        End Get
    End Property

    Private _booAbschluss As Boolean
    Public Property Abschluss As Boolean
        Get
            Return _booAbschluss
        End Get
        Set(ByVal Value As Boolean)
            ' The field is compared and set by hand instead of through SetProperty. That way the
            ' notifications below go out only after the input mode and payment state have been
            ' changed.
            If _booAbschluss <> Value Then
                _booAbschluss = Value
                If Value Then
                    ' The payment lists are built only when no receipt type is selected yet.
                    ' Re-entering checkout with a type already chosen keeps the existing lists.
                    If SelectedBelegArt_AbschlussAuswahl Is Nothing Then
                        InitZahlungsmittel()
                    End If
                    AktuelleEingabeFunktion = FunktionsType.Zahlungsmittel
                Else
                    ' In portrait tablet mode, leaving checkout keeps the selected receipt type
                    ' and the payments already entered. Otherwise both are reset.
                    If Not EinstellungenKassa.TabletModusHochformat Then
                        SelectedBelegArt_AbschlussAuswahl = Nothing
                        ZahlungenZuruecksetzen(True)
                    End If
                    AktuelleEingabeFunktion = FunktionsType.ProduktEingeben
                End If
                OnPropertyChanged("Abschluss")
                OnPropertyChanged("DisableEingabebereich")
                OnPropertyChanged("DisableEingabeZeile")
                OnPropertyChanged("SchnellparkenEnabled")
                OnPropertyChanged("KundeloeschenEnabled")
                SetButtonsEnabled()
                ' The event is raised last, after the bound properties and button states are
                ' already up to date.
                RaiseEvent AbschlussChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    Public Event AbschlussChanged As EventHandler(Of EventArgs)

    Private _booSicherheitsEinrichtungVerwenden As Boolean
    Public Property SicherheitsEinrichtungVerwenden As Boolean
        Get
            Return _booSicherheitsEinrichtungVerwenden
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_booSicherheitsEinrichtungVerwenden, Value, "SicherheitsEinrichtungVerwenden")
        End Set
    End Property

    Private _booTrainingsbuchungMoeglich As Boolean
    Public Property TrainingsbuchungMoeglich As Boolean
        Get
            Return _booTrainingsbuchungMoeglich
        End Get
        Set(ByVal Value As Boolean)
            If SetProperty(_booTrainingsbuchungMoeglich, Value, "TrainingsbuchungMoeglich") Then
                SetTrainingsbuchungEnabledState()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing changes unless both the till setting and TrainingsbuchungMoeglich are True and a
    ''' training button exists. The checks run in order, and the first match disables the button. A
    ''' voucher, terminal or credit-note payment method, whether current or already recorded, also
    ''' clears the receipt-type selection. A selected credit-note receipt type disables the button
    ''' but keeps the selection. Only when none of these match is the button enabled.
    ''' </summary>
    Private Sub SetTrainingsbuchungEnabledState()
        'Einstellung oder Flow-State entscheidet Enable-Status dieses Buttons grundsätzlich
        If EinstellungenKassa.Trainingsbuchungen AndAlso TrainingsbuchungMoeglich Then
            Dim objBtn As IFunktionsButton_BelegArt_AbschlussAuswahl =
                    BelegArt_AbschlussAuswahl.FirstOrDefault(Function(b) b.BelegArtType = BelegArtType.Trainingsbuchung)
            If objBtn IsNot Nothing Then
                If AktuellesZahlungsmittel IsNot Nothing AndAlso
                (AktuellesZahlungsmittel.Type = ZahlungsmittelType.Gutschein _
                    Or AktuellesZahlungsmittel.Type = ZahlungsmittelType.PaymentTerminal _
                    Or AktuellesZahlungsmittel.Type = ZahlungsmittelType.Gutschrift) Then
                    objBtn.Enabled = False
                    ' The selection is cleared so that a training booking chosen earlier does not
                    ' stay active alongside an incompatible payment.
                    SelectedBelegArt_AbschlussAuswahl = Nothing
                    Exit Sub
                End If
                If SelectedBelegArt_AbschlussAuswahl IsNot Nothing AndAlso SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Gutschrift Then
                    objBtn.Enabled = False
                    Exit Sub
                End If
                ' Covers payments already recorded on the receipt, not just the payment method
                ' currently chosen.
                If Beleg.Zahlungsdaten.Where(
                    Function(z) z.ZahlungsmittelType = ZahlungsmittelType.PaymentTerminal Or
                                z.ZahlungsmittelType = ZahlungsmittelType.Gutschein Or
                                z.ZahlungsmittelType = ZahlungsmittelType.Gutschrift).Count > 0 Then
                    objBtn.Enabled = False
                    SelectedBelegArt_AbschlussAuswahl = Nothing
                    Exit Sub
                End If
                objBtn.Enabled = True
            End If
        End If
    End Sub

    Private _booEigenverbrauchWerbungskostenMoeglich As Boolean
    Public Property EigenverbrauchWerbungskostenMoeglich As Boolean
        Get
            Return _booEigenverbrauchWerbungskostenMoeglich
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_booEigenverbrauchWerbungskostenMoeglich, Value, "EigenverbrauchWerbungskostenMoeglich")
        End Set
    End Property

    Private _booAbschlussFertig As Boolean
    Public Property AbschlussFertig As Boolean
        Get
            Return _booAbschlussFertig
        End Get
        Set(ByVal Value As Boolean)
            If SetProperty(_booAbschlussFertig, Value, "AbschlussFertig") Then
                ' Busy is cleared only when the finished flag actually changes, whether to True or
                ' to False.
                IsBusy = False
            End If
        End Set
    End Property

    Private Sub InitZahlungsmittel()
        ' Both collections are cleared together so buttons and dictionary entries stay paired one
        ' to one.
        _objZahlungsmittelAuswahl.Clear()
        _objZahlungsmittelAuswahlDictionary.Clear()
        Dim objZahlungsmittelListe As New List(Of IZahlungsmittel)
        'Bargeld
        objZahlungsmittelListe.Add(New Zahlungsmittel(ZahlungsmittelType.Bargeld))
        'Bankomat
        If BankomatTerminal.Aktiv And
            BankomatStornoVorhanden = False And Beleg.GesamtSumme > 0 And Beleg.IstStornoBeleg = False Then
            objZahlungsmittelListe.Add(New Zahlungsmittel(ZahlungsmittelType.PaymentTerminal))
        Else
            objZahlungsmittelListe.AddRange(_objBankomatKreditkarten)
        End If
        'Gutscheine
        If EinstellungenKassa.KassaGutscheine > 0 And Not _booAbschlussWertgutschein Then
            objZahlungsmittelListe.Add(New Zahlungsmittel(ZahlungsmittelType.Gutschein))
        End If
        'Wertgutscheine und Gutschriften
        If Not _booAbschlussWertgutschein Then
            If EinstellungenKassa.KassaWertGutscheine > 0 Then
                objZahlungsmittelListe.Add(New Zahlungsmittel(ZahlungsmittelType.WertGutschein))
            End If
            ' Unlike the terminal check, a total of exactly 0 still offers the credit-note
            ' payment.
            If EinstellungenKassa.GutschriftenVerwenden And Beleg.GesamtSumme >= 0 Then
                objZahlungsmittelListe.Add(New Zahlungsmittel(ZahlungsmittelType.Gutschrift))
            End If
        End If
        For Each Zahlungsmittel In objZahlungsmittelListe
            ' Each button takes its caption and image from its payment method. The dictionary lets
            ' a pressed button be resolved back to that payment method.
            Dim objFunktionsButton As New FunktionsButton(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, Zahlungsmittel.Bezeichnung, String.Empty, Zahlungsmittel.ImageResourceName)
            _objZahlungsmittelAuswahl.Add(objFunktionsButton)
            _objZahlungsmittelAuswahlDictionary.Add(objFunktionsButton, Zahlungsmittel)
        Next

        ' Cash is always added, so the dictionary is never empty here and First cannot throw.
        Dim barfarbe As KeyValuePair(Of IFunktionsButton, IZahlungsmittel) = _objZahlungsmittelAuswahlDictionary.First
        SetAktuellesZahlungsmittel(barfarbe.Value)
        'Belegabschlussart
        _objBelegArt_AbschlussAuswahl.Clear()
        ' Closing a value voucher offers no receipt-type options at all.
        If Not _booAbschlussWertgutschein Then
            'Lieferschein
            If Not BasicKassa AndAlso Not Bon_aus_Lieferschein AndAlso Not Bon_Wiederholung _
            AndAlso Not Beleg.IstStornoBeleg AndAlso Verkaeufer IsNot Nothing _
            AndAlso Verkaeufer.Einstellungen.LieferscheineEnabled AndAlso Not BankomatStornoVorhanden Then
                _objBelegArt_AbschlussAuswahl.Add(New FunktionsButton_BelegArt_AbschlussAuswahl(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, "Lieferschein", String.Empty, String.Empty, BelegArtType.Lieferschein))
            End If
            'Training
            If Not Bon_Wiederholung AndAlso Not Beleg.IstStornoBeleg AndAlso Not Bon_aus_Lieferschein AndAlso TrainingsbuchungMoeglich AndAlso EinstellungenKassa.Trainingsbuchungen AndAlso SicherheitsEinrichtungVerwenden Then
                _objBelegArt_AbschlussAuswahl.Add(New FunktionsButton_BelegArt_AbschlussAuswahl(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, "Trainingsbuchung", String.Empty, String.Empty, BelegArtType.Trainingsbuchung))
            End If
            'Gutschrift
            If EinstellungenKassa.GutschriftenVerwenden Then
                _objBelegArt_AbschlussAuswahl.Add(New FunktionsButton_BelegArt_AbschlussAuswahl(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, "Gutschrift ausstellen", String.Empty, String.Empty, BelegArtType.Gutschrift))
            End If
            ' Own-consumption and advertising-cost receipts need either a full till that is not in
            ' offline mode and has the permission flag, or a basic till with the extended module.
            ' Either way, repeated, storno and delivery-note-based receipts are excluded.
            If ((Not EinstellungenKassa.ADMOfflineModus AndAlso EigenverbrauchWerbungskostenMoeglich AndAlso Not BasicKassa) _
            Or (BasicKassa AndAlso ErweitertesModul)) _
            AndAlso Not Bon_Wiederholung AndAlso Not Beleg.IstStornoBeleg AndAlso Not Bon_aus_Lieferschein Then
                'Eigenverbrauch
                If EinstellungenKassa.Eigenverbrauch Then
                    _objBelegArt_AbschlussAuswahl.Add(New FunktionsButton_BelegArt_AbschlussAuswahl(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, "Eigenverbrauch", String.Empty, String.Empty, BelegArtType.Eigenverbrauch))
                End If
                'Werbungskosten
                If EinstellungenKassa.Werbungskosten Then
                    _objBelegArt_AbschlussAuswahl.Add(New FunktionsButton_BelegArt_AbschlussAuswahl(FunktionsGruppe.Abschluss, FunktionsType.Zahlungsmittel, "Werbungskosten", String.Empty, String.Empty, BelegArtType.Werbungskosten))
                End If
            End If
        End If
        ' Enabled states are set only after both lists are complete, because they depend on the
        ' new entries.
        SetZahlungsmittelButtonEnabledState()
        ' Listeners are notified after the default payment method is selected and both lists are
        ' filled.
        RaiseEvent ZahlungsmittelInitialized(Me, New EventArgs)
    End Sub

#End Region

    Public Event ZahlungsmittelInitialized As EventHandler(Of EventArgs)

    ''' <summary>
    ''' These are the payment buttons shown to the user. Being observable, each Clear and Add in
    ''' InitZahlungsmittel reaches bound views directly.
    ''' </summary>
    Private _objZahlungsmittelAuswahl As System.Collections.ObjectModel.ObservableCollection(Of IFunktionsButton)

    ''' <summary>
    ''' These are the receipt-type buttons for checkout. They are rebuilt in InitZahlungsmittel and
    ''' searched for the training entry in SetTrainingsbuchungEnabledState.
    ''' </summary>
    Private _objBelegArt_AbschlussAuswahl As System.Collections.ObjectModel.ObservableCollection(Of IFunktionsButton_BelegArt_AbschlussAuswahl)

    ''' <summary>
    ''' When True, InitZahlungsmittel offers only cash plus the terminal or card entries, and no
    ''' receipt types.
    ''' </summary>
    Private _booAbschlussWertgutschein As Boolean

End Class

End Namespace

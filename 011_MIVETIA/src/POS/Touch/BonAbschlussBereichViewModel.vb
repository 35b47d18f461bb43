' View model for the receipt-closing area. Payment buttons and document-type buttons go straight
' to the client, while finishing and aborting a receipt go through FunktionAusfuehren, which adds
' checks and questions before handing over to the base class. The finish command is disabled on
' the dispatcher when pressed. It is enabled again when the client raises OnNeuerBeleg or
' AbschlussNichtMoeglich, when the terminal raises AnzeigeChanged, or when the payment check
' fails. Choosing a delivery note without a customer opens a customer search and clears the choice
' if none is picked.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class BonAbschlussBereichViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As POSClientBase)

        MyBase.New(CurrentClient)

        ZahlungsmittelButtonCommand = New Command(Of IFunktionsButton)(AddressOf ZahlungsmittelCommandAction)
        BelegArt_AuswahlButtonCommand = New Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl)(AddressOf BelegArt_AuswahlButtonCommandAction)

        BonAbschlussFertigstellenCommand = CreateFunktionsCommand(FunktionsType.BonAbschlussFertigstellen)
        BonAbschlussAbbrechenCommand = CreateFunktionsCommand(FunktionsType.BonAbschlussAbbrechen)

        ' Apart from the failed-payment path in FunktionAusfuehren, these three events are the
        ' only way a disabled finish button is enabled again. This class never removes the
        ' handlers.
        AddHandler CurrentClient.OnNeuerBeleg, AddressOf ResetBonAbschlussFertigstellenEnabledstate
        AddHandler CurrentClient.BankomatTerminal.AnzeigeChanged, AddressOf ResetBonAbschlussFertigstellenEnabledstate
        AddHandler CurrentClient.AbschlussNichtMoeglich, AddressOf ResetBonAbschlussFertigstellenEnabledstate

    End Sub

#Region "Commands"

    Private _BonAbschlussFertigstellenCommand As FunktionsCommand
    Public Property BonAbschlussFertigstellenCommand() As FunktionsCommand
        Get
            Return _BonAbschlussFertigstellenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _BonAbschlussFertigstellenCommand = value
        End Set
    End Property
    Private _BonAbschlussAbbrechenCommand As FunktionsCommand
    Public Property BonAbschlussAbbrechenCommand() As FunktionsCommand
        Get
            Return _BonAbschlussAbbrechenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _BonAbschlussAbbrechenCommand = value
        End Set
    End Property
    Private _ZahlungsmittelButtonCommand As Command(Of IFunktionsButton)
    Public Property ZahlungsmittelButtonCommand() As Command(Of IFunktionsButton)
        Get
            Return _ZahlungsmittelButtonCommand
        End Get
        Set(ByVal value As Command(Of IFunktionsButton))
            _ZahlungsmittelButtonCommand = value
        End Set
    End Property
    Private _BelegArt_AuswahlButtonCommand As Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
    Public Property BelegArt_AuswahlButtonCommand() As Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
        Get
            Return _BelegArt_AuswahlButtonCommand
        End Get
        Set(ByVal value As Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl))
            _BelegArt_AuswahlButtonCommand = value
        End Set
    End Property

#End Region

#Region "Functions"

    Private Sub ZahlungsmittelCommandAction(Zahlungsmittel As IFunktionsButton)
        Me.Client.ZahlungsmittelAuswaehlen(Zahlungsmittel)
    End Sub
    ''' <summary>
    ''' The change goes through BeginInvoke, so Enabled is set on the client's dispatcher whichever
    ''' thread raised the event. The change is queued, not run at once.
    ''' </summary>
    Private Sub ResetBonAbschlussFertigstellenEnabledstate(sender As Object, e As EventArgs)
        Me.Client.CurrentDispatcher.BeginInvoke(Sub() SetBonAbschlussFertigstellenEnabledstate(True))
    End Sub
    ''' <summary>
    ''' The disable is also queued on the dispatcher, so it takes effect after the current handler
    ''' returns rather than immediately.
    ''' </summary>
    Private Sub OnAbschlussCommandClicked()
        Me.Client.CurrentDispatcher.BeginInvoke(Sub() SetBonAbschlussFertigstellenEnabledstate(False))
    End Sub
    Private Sub SetBonAbschlussFertigstellenEnabledstate(Value As Boolean)
        BonAbschlussFertigstellenCommand.Enabled = Value
    End Sub

    ''' <summary>
    ''' Only finishing and aborting outside admin mode get extra handling here. Any other function
    ''' type, and any function in admin mode, reaches the base call at the end unchanged.
    ''' </summary>
    Protected Overrides Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)


        ' The non-short-circuit And reads Funktion.Type even in admin mode. The button is disabled
        ' first to block a second press while the closing runs.
        If Not Me.Client.AdminModus And Funktion.Type = FunktionsType.BonAbschlussFertigstellen Then
            Me.OnAbschlussCommandClicked()

            ' When payment is not complete, the user sees an error, the button is enabled again
            ' synchronously and the base call is skipped, so nothing is finished.
            If Not Me.Client.ZahlungsAbschlussMoeglich Then
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBox("Eingabe ist ungültig!")
                Me.SetBonAbschlussFertigstellenEnabledstate(True)
                Return
            Else
                'Msgbox und Property setzen
                If Me.Client.Bon_Wiederholung Then
                    ' On a repeated receipt with Gutschrift chosen as the document type,
                    ' GutschriftNachdruck is asked for when WiederholenGutschriftAusstellen is set
                    ' and is set without asking otherwise. Both branches check
                    ' SelectedBelegArt_AbschlussAuswahl for Nothing before reading BelegArtType.
                    If Me.Client.WiederholenGutschriftAusstellen AndAlso Not Me.Client.SelectedBelegArt_AbschlussAuswahl Is Nothing AndAlso Me.Client.SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Gutschrift Then
                        'beide True
                        If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Soll auch die Gutschrift zum Einlösen erneut gedruckt werden?") Then
                            Me.Client.GutschriftNachdruck = True
                        End If
                    ElseIf Not Me.Client.SelectedBelegArt_AbschlussAuswahl Is Nothing AndAlso Me.Client.SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Gutschrift Then
                        'nur Gutschrift True
                        Me.Client.GutschriftNachdruck = True
                    End If

                    ' Cancellation receipts are never offered as a copy. For other receipts, a Yes
                    ' sets AusdruckAlsKopie before the base call runs.
                    If Not Me.Client.Beleg.IstStornoBeleg Then
                        If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Soll der Bon als Kopie gedruckt werden?") Then
                            Me.Client.Beleg.AusdruckAlsKopie = True
                        End If
                    End If

                End If
            End If
        End If

        ' Aborting asks for confirmation only for repeated, cancellation or voucher-issuing
        ' receipts. A plain sale aborts straight through the base call.
        If Not Me.Client.AdminModus And Funktion.Type = FunktionsType.BonAbschlussAbbrechen AndAlso (Me.Client.Bon_Wiederholung Or Me.Client.Beleg.IstStornoBeleg Or Me.Client.OnAbschlussWertgutschein) Then
            If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?") Then
                ' The voucher-issue dialog is closed and its values reset before NeuerBarverkauf
                ' is called.
                If Me.Client.OnAbschlussWertgutschein Then
                    Me.Client.OnAusgabeWertgutschein(OptionContext.Schliessen)
                    Me.Client.AusgabeWertgutschein.ResetWerte()
                End If
                ' After NeuerBarverkauf, execution still falls through to the base call with the
                ' abort function.
                Me.Client.NeuerBarverkauf()
            Else
                ' Answering No leaves the receipt as it is and skips the base call.
                Return
            End If
        End If

        MyBase.FunktionAusfuehren(Funktion)
    End Sub

    Private Async Sub BelegArt_AuswahlButtonCommandAction(BegArt_Auswahl As IFunktionsButton_BelegArt_AbschlussAuswahl)

        ' The choice is stored at once, so the client sees it even while the customer dialog below
        ' is open.
        Me.Client.SelectedBelegArt_AbschlussAuswahl = BegArt_Auswahl

        ' A Nothing argument simply clears the selection. Only Lieferschein needs a customer, and
        ' only when none is set yet.
        If (BegArt_Auswahl IsNot Nothing) Then
            If BegArt_Auswahl.BelegArtType = BelegArtType.Lieferschein Then
                If (Me.Client.Kunde Is Nothing) Then
                    Await DialogWindow.ShowDialogWindow(New KontaktsucheViewModel(Me.Client.CreateKundeSuchenClient), New KundeAuswahlView, True)

                    ' If the search ended without setting Kunde, the delivery-note choice is
                    ' withdrawn. For example, picking Lieferschein with no customer and then
                    ' cancelling the search leaves SelectedBelegArt_AbschlussAuswahl as Nothing.
                    If Me.Client.Kunde Is Nothing Then
                        Me.Client.SelectedBelegArt_AbschlussAuswahl = Nothing
                    End If
                End If
            End If
        End If

    End Sub

#End Region


End Class
End Namespace

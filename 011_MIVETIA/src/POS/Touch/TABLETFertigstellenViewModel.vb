' Two tablet point-of-sale view models: one for the screen that finishes a receipt and one for the
' dialog where the amount for a chosen payment method is typed in. The finishing view model wires
' function commands in its constructor and sends function buttons through its FunktionAusfuehren
' override. That override adds confirmations, reprint flags and navigation for some function types
' and hands the rest to the base class. Picking a payment method stores it on the client and then
' opens the entry dialog, whose constructor reads that stored button. Both classes share all state
' through the client: the selected payment button, the selected document type, the customer and
' the current Beleg.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch
    Public Class TABLETFertigstellenViewModel
        Inherits POSViewModelBase

#Region "Constructor"

        Public Sub New(CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)

            TABLETMenueLeisteUnten = New TABLETMenueleisteUntenViewModel(Me.Client, FunktionsButtonEbene.Gesamtebene)

            TABLETGesamtRabattBetragCommand = CreateFunktionsCommand(FunktionsType.GesamtRabattBetrag, True)
            KontaktsucheCommand = CreateFunktionsCommand(FunktionsType.Kontaktsuche, True)
            BonParkenCommand = CreateFunktionsCommand(FunktionsType.BonParken, True)

            AbbrechenCommand = CreateFunktionsCommand(FunktionsType.BonAbschlussAbbrechen, True)
            FertigCommand = CreateFunktionsCommand(FunktionsType.BonAbschlussFertigstellen, True)

            ResetCommand = CreateFunktionsCommand(FunktionsType.ZahlungenZuruecksetzen, True)
        End Sub

#End Region

#Region "Eigenschaften"

        Public Property TABLETMenueLeisteUnten As TABLETMenueleisteUntenViewModel

        Public Property AbbrechenCommand As FunktionsCommand

        Public Property FertigCommand As FunktionsCommand

        Public Property ResetCommand As FunktionsCommand

        Public Property TABLETGesamtRabattBetragCommand As FunktionsCommand

        Public Property KontaktsucheCommand As FunktionsCommand

        Public Property BonParkenCommand As FunktionsCommand

        ''' <summary>
        ''' Initialized before the constructor body runs, so the payment-method buttons are usable
        ''' even though the constructor never assigns them.
        ''' </summary>
        Public Property ZahlungsmittelButtonCommand As Command(Of IFunktionsButton) = New Command(Of IFunktionsButton)(AddressOf ZahlungsmittelCommandAction)

        Public Property BelegArt_AuswahlButtonCommand As Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl) = New Command(Of IFunktionsButton_BelegArt_AbschlussAuswahl)(AddressOf BelegArt_AuswahlButtonCommandAction)

        Public Property KeinKundeCommand As Command = New Command(AddressOf KeinKunde)

        Private _objBelegArt_AbschlussAuswahl As New ObjectModel.ObservableCollection(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
        ''' <summary>
        ''' The getter rebuilds the list on every read by clearing it and adding only the Gutschrift
        ''' and Lieferschein entries from the client. For a client list of Rechnung, Gutschrift and
        ''' Lieferschein, two entries result. The same collection instance is always returned, so a
        ''' bound view keeps one reference and sees the clear and add notifications.
        ''' </summary>
        Public ReadOnly Property BelegArt_AbschlussAuswahl As ObjectModel.ObservableCollection(Of IFunktionsButton_BelegArt_AbschlussAuswahl)
            Get
                _objBelegArt_AbschlussAuswahl.Clear()
                For Each b In Me.Client.BelegArt_AbschlussAuswahl.Where(Function(x) x.BelegArtType = BelegArtType.Gutschrift Or x.BelegArtType = BelegArtType.Lieferschein)
                    _objBelegArt_AbschlussAuswahl.Add(b)
                Next
                Return _objBelegArt_AbschlussAuswahl
            End Get
        End Property

#End Region

#Region "Methoden"

        ''' <summary>
        ''' Reuses an existing instance when SelectViewModel finds one; only otherwise does it
        ''' create a new view model bound to the main view model's client.
        ''' </summary>
        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETFertigstellenViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETFertigstellenViewModel(TABLETMainViewModel.Current.Client)
            End If
        End Sub

#End Region

#Region "private Methoden"

        ''' <summary>
        ''' The selection is stored even when it is Nothing, which clears any earlier choice. Only a
        ''' delivery note with no customer opens the contact search, called with True, unlike the
        ''' plain Kontaktsuche button, which passes False.
        ''' </summary>
        Private Sub BelegArt_AuswahlButtonCommandAction(BelegArt_Auswahl As IFunktionsButton_BelegArt_AbschlussAuswahl)
            Me.Client.SelectedBelegArt_AbschlussAuswahl = BelegArt_Auswahl

            If BelegArt_Auswahl IsNot Nothing Then
                If BelegArt_Auswahl.BelegArtType = BelegArtType.Lieferschein Then
                    If Me.Client.Kunde Is Nothing Then
                        TABLETKontaktSucheViewModel.Anzeigen(True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Selecting Nothing as the customer removes any customer from the current sale.
        ''' </summary>
        Private Sub KeinKunde()
            Me.Client.KundeAuswaehlen(Nothing, False)
        End Sub

        ''' <summary>
        ''' As an Async Sub, callers cannot await this, so the value dialog opened for discounts
        ''' finishes after the call has already returned.
        ''' </summary>
        Protected Overrides Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)
            Select Case Funktion.Type
                ' The base handler runs first, and then the value-entry dialog opens at total
                ' level; errors from the dialog are only shown as a message.
                Case FunktionsType.GesamtRabattBetrag, FunktionsType.GesamtRabattProzent
                    MyBase.FunktionAusfuehren(Funktion)
                    Try
                        Await DialogWindow.ShowDialogWindow(New TABLETEingabeWertViewModel(Me.Client, False, FunktionsButtonEbene.Gesamtebene), New TABLETEingabeWertView, False, "TABLETWindowStyle")
                    Catch ex As Exception
                        CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                    End Try
                Case FunktionsType.BonAbschlussFertigstellen
                    ' Nothing is finished while the client reports that payment cannot be
                    ' completed.
                    If Not Me.Client.ZahlungsAbschlussMoeglich Then
                        CacheContainer.UIFunctions.ShowMessageBox("Eingabe ist ungültig!")
                    Else
                        ' For a repeated receipt, a selected Gutschrift is always reprinted, but
                        ' only when WiederholenGutschriftAusstellen is set is the user asked
                        ' first. With that flag false, the reprint flag is set without a question.
                        If Me.Client.Bon_Wiederholung Then

                            If Me.Client.WiederholenGutschriftAusstellen AndAlso Me.Client.SelectedBelegArt_AbschlussAuswahl IsNot Nothing AndAlso Me.Client.SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Gutschrift Then
                                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Soll auch die Gutschrift zum Einlösen erneut gedruckt werden?") Then
                                    Me.Client.GutschriftNachdruck = True
                                End If
                            ElseIf Me.Client.SelectedBelegArt_AbschlussAuswahl IsNot Nothing AndAlso Me.Client.SelectedBelegArt_AbschlussAuswahl.BelegArtType = BelegArtType.Gutschrift Then
                                Me.Client.GutschriftNachdruck = True
                            End If

                            ' The copy question is skipped for cancellation receipts.
                            If Not Me.Client.Beleg.IstStornoBeleg Then
                                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Soll der Bon als Kopie gedruckt werden?") Then
                                    Me.Client.Beleg.AusdruckAlsKopie = True
                                End If
                            End If

                        End If
                        ' The reprint and copy flags are set before the base handler runs.
                        MyBase.FunktionAusfuehren(Funktion)
                    End If
                Case FunktionsType.BonAbschlussAbbrechen
                    ' Only repeated, cancellation or resumed receipts need confirmation. Declining
                    ' leaves the method at once, so the document-type selection stays and no view
                    ' change happens. Accepting starts a new cash sale before the shared cleanup
                    ' below.
                    If Me.Client.Bon_Wiederholung Or Me.Client.Beleg.IstStornoBeleg Or Me.Client.Wiederaufnahme Then
                        If Not CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?") Then
                            Exit Sub
                        End If
                        Me.Client.NeuerBarverkauf()
                    End If

                    ' Every path that reaches this point clears the selected document type, runs
                    ' the base handler and returns to the entry view, in that order.
                    Me.Client.SelectedBelegArt_AbschlussAuswahl = Nothing

                    MyBase.FunktionAusfuehren(Funktion)
                    TABLETErfassenViewModel.Anzeigen()
                Case FunktionsType.Kontaktsuche
                    TABLETKontaktSucheViewModel.Anzeigen(False)
                Case FunktionsType.BonParken
                    Me.Client.TABLETViewSteuerung.BonParken(2)
                Case Else
                    MyBase.FunktionAusfuehren(Funktion)
            End Select
        End Sub

        ''' <summary>
        ''' The payment method must be selected before the dialog view model is built, because its
        ''' constructor reads the selected button's header text.
        ''' </summary>
        Private Async Sub ZahlungsmittelCommandAction(Zahlungsmittel As IFunktionsButton)
            Dim ret As Boolean

            Me.Client.ZahlungsmittelAuswaehlen(Zahlungsmittel)
            ret = Await DialogWindow.ShowDialogWindow(New TABLETZahlungsmittelEingabeViewModel(Me.Client), New TABLETZahlungsmittelEingabeView, False, "TABLETWindowStyle")

        End Sub

#End Region

    End Class

    Public Class TABLETZahlungsmittelEingabeViewModel
        Inherits POSViewModelBase

#Region "Constructor"

        Public Sub New(CurrentClient As Client.POSClientBase)
            MyBase.New(CurrentClient)

            ' Needs SelectedZahlungsmittelButton to be set beforehand; if it is Nothing, this line
            ' throws.
            Titel = Me.Client.SelectedZahlungsmittelButton.HeaderText

            Me.KeyboardViewModel = New TabletKeyboardViewModel(Me.Client)

            NumericKeyPad = New NumericKeyPadViewModel(Me.Client, True, True)

            ' Backspace is a function button routed to FunktionAusfuehren, which this class does
            ' not override, so the base implementation handles it.
            ZeichenLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf FunktionAusfuehren)

        End Sub

#End Region

#Region "Eigenschaften"

        Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)

        Public Property FertigCommand As New Command(AddressOf Fertig)

        Public Property ZeichenLoeschenCommand As FunktionsCommand

        Public Property KeyboardViewModel As TabletKeyboardViewModel

        Public Property NumericKeyPad As NumericKeyPadViewModel

#End Region

#Region "private Methoden"

        ''' <summary>
        ''' Cancel closes with True, while Fertig closes with False after the input has been
        ''' confirmed.
        ''' </summary>
        Private Sub Abbrechen()
            Me.Close(True)
        End Sub

        ''' <summary>
        ''' Close is reached only after EingabeBestaetigen completes. If the confirmation throws,
        ''' the dialog stays open.
        ''' </summary>
        Private Async Sub Fertig()
            Await Me.Client.EingabeBestaetigen()
            Me.Close(False)
        End Sub


#End Region

    End Class

End Namespace

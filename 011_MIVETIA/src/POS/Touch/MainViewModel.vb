' Top-level touch POS screen: it creates one view model per screen area, and all of them share the
' same client, so state moves through the client rather than between the areas. A separate search
' keyboard dialog is seeded from the client's EingabeSuchparameterFuerArtikelgruppen and refreshed
' from it whenever the client reports KeyboardAnzeigenSuche as true. The Escape handler decides,
' from the client's closing state and receipt, whether to leave the closing step, discard the
' receipt for a new cash sale, or close the register.
Imports MIVETIA.Caching.Client
Imports MIVETIA.POS.Touch

Namespace POS.Touch
Public Class MainViewModel
    Inherits POSViewModelBase

    Public Sub New(ByVal CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        Me.EingabeBereich = New EingabeBereichViewModel(Me.Client)
        Me.KeyboardBereich = New KeyboardViewModel(Me.Client)
        Me.NavigationsBereich = New NavigationsBereichViewModel(Me.Client)
        Me.ProdukteBereich = New ProdukteBereichViewModel(Me.Client)
        Me.AbschlussBereich = New AbschlussBereichViewModel(Me.Client)
        Me.EinkaufslisteBereich = New PositionslisteBereichViewModel(Me.Client)
        Me.TitelleistenBereich = New TitelleistenBereichViewModel(Me.Client)
        Me.BonAbschlussBereich = New BonAbschlussBereichViewModel(Me.Client)
        Me.BonAbschlussZahlungsmittelBereich = New BonAbschlussZahlungsmittelBereichViewModel(Me.Client)
        Me.Parkbereich = New ParkbereichViewModel(Me.Client)
        Me.BonAbschlussFertigstellenBereich = New BonAbschlussFertigstellenViewModel(Me.Client)
        Me.BankomatTerminalBereich = New BankomatTerminalViewModel(Me.Client)
        Me.AdminEingabeaufforderungBereich = New AdminEingabeaufforderungBereichViewModel(Me.Client)
        Me.StatusleisteBereich = New StatusleistenBereichViewModel(Me.Client)
        Me.BusyIndicatorBereich = New BusyIndicatorViewModel(Me.Client)
        Me.SchnellparkenBereich = New SchnellparkenBereichViewModel(Me.Client)
        ' Seeds the dialog with the title "Suche:", the client's current search text and 99; only
        ' the value at this moment is copied, which is why the handler below refreshes it.
        Me.KeyboardDialogViewModel = New KeyboardDialogViewModel("Suche:", Me.Client.EingabeSuchparameterFuerArtikelgruppen, 99, Me.Client)
        Me.KeyboardDialogViewModel.TextMehrzeiligNichtVonEinstellung = False
        ' Subscribing only after the dialog exists means the handler never meets a Nothing dialog.
        AddHandler Me.Client.PropertyChanged, AddressOf PropertyChanged_Handler
    End Sub

    Public Property EingabeBereich As EingabeBereichViewModel
    Public Property KeyboardBereich As KeyboardViewModel
    Public Property NavigationsBereich As NavigationsBereichViewModel
    Public Property ProdukteBereich As ProdukteBereichViewModel
    Public Property AbschlussBereich As AbschlussBereichViewModel
    Public Property EinkaufslisteBereich As PositionslisteBereichViewModel
    Public Property TitelleistenBereich As TitelleistenBereichViewModel
    Public Property BonAbschlussBereich As BonAbschlussBereichViewModel
    Public Property BonAbschlussZahlungsmittelBereich As BonAbschlussZahlungsmittelBereichViewModel
    Public Property Parkbereich As ParkbereichViewModel
    Public Property BonAbschlussFertigstellenBereich As BonAbschlussFertigstellenViewModel
    Public Property BankomatTerminalBereich As BankomatTerminalViewModel
    Public Property AdminEingabeaufforderungBereich As AdminEingabeaufforderungBereichViewModel
    Public Property StatusleisteBereich As StatusleistenBereichViewModel
    Public Property BusyIndicatorBereich As BusyIndicatorViewModel
    Public Property SchnellparkenBereich As SchnellparkenBereichViewModel
    Public Property KeyboardDialogViewModel As KeyboardDialogViewModel

    ''' <summary>
    ''' Flips the client's TestAndy flag on each call.
    ''' </summary>
    Private Sub ToggleExtendedButtons()
        If Me.Client.TestAndy = True Then
            Me.Client.TestAndy = False
        Else
            Me.Client.TestAndy = True
        End If
    End Sub

    Private Sub ShowAdminEingabeaufforderung()
        Throw New NotImplementedException
    End Sub

    Public Property cmdShowExtendedButtons As New Command(AddressOf ToggleExtendedButtons)
    Public Property cmdShowAdminEingabeaufforderung As New Command(AddressOf ShowAdminEingabeaufforderung)


    ''' <summary>
    ''' Checked in order: a Wertgutschein closing asks before starting a new cash sale; a repeat or
    ''' storno receipt starts one without asking; a receipt with positions first leaves the closing
    ''' step if it is active, otherwise asks to discard; an empty receipt asks to close the
    ''' register. Pending Bankomat payment changes block every branch except the empty-receipt one.
    ''' Example: 3 positions, Abschluss true, no Bankomat changes: the first Escape sets Abschluss
    ''' False, the second asks to discard.
    ''' </summary>
    Public Sub KeyUp_Escape()
        If Me.Client.OnAbschlussWertgutschein Then
            'Beim Wertgutschein-Abschluss
            If Me.Client.BankomatZahlungenHasChanges = False AndAlso CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?") = True Then
                Me.Client.NeuerBarverkauf()
            End If
        ElseIf Me.Client.Bon_Wiederholung Or Me.Client.Beleg.IstStornoBeleg Then 'wiederholungsbeleg darf nicht geändert werden
            If Me.Client.BankomatZahlungenHasChanges = False Then Me.Client.NeuerBarverkauf()
        Else
            If Me.Client.Beleg.AnzahlPositionen > 0 Then
                If Me.Client.BankomatZahlungenHasChanges = False Then
                    If Me.Client.Abschluss Then
                        Me.Client.Abschluss = False
                    Else
                        If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?") = True Then
                            Me.Client.NeuerBarverkauf()
                        End If
                    End If
                End If
            Else
                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Kassa schließen?") = True Then
                    Me.Client.Schliessen(ExitMode.KassaSchliessen)
                End If
            End If
        End If
    End Sub

    Private Sub PropertyChanged_Handler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only the KeyboardAnzeigenSuche change is acted on, and only when it turned true; hiding
        ' the keyboard leaves the dialog text as it is.
        If e.PropertyName.Equals("KeyboardAnzeigenSuche") Then
            If Me.Client.KeyboardAnzeigenSuche = True Then
                Me.KeyboardDialogViewModel.EingabeText = Me.Client.EingabeSuchparameterFuerArtikelgruppen
            End If
        End If
    End Sub

End Class
End Namespace

' Drives the tablet checkout step where parked positions are chosen for take-over before closing.
' The constructor is private, so Anzeigen is the entry point: it reuses an instance the main view
' model already holds or makes a new one active. The select-all and select-none buttons are
' FunktionsCommands that come back through FunktionAusfuehren and call
' ParkFunktion.ChangeAuswahlAlle. Whenever ParkFunktion raises PosUebernehmenChanged, both enable
' flags are re-read from the view counts. Abbrechen resets bon splitting before returning to the
' start view, and Weiter hands control to TABLETViewSteuerung.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class TABLETAbrechnenViewModel
    Inherits POSViewModelBase

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Private, so instances come only through Anzeigen.
    ''' </summary>
    Private Sub New(ByVal CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        TABLETAbrechnenMenueOptionen = New TABLETAbrechnenMenueOptionenViewModel(Client)

        ' Keeps both button enable flags in step with the take-over state that ParkFunktion holds.
        AddHandler Client.ParkFunktion.PosUebernehmenChanged, AddressOf SetWaehlenEnabled

        ' Clicks on these commands arrive in FunktionAusfuehren, which picks the action by
        ' FunktionsType.
        AllePosWaehlenCommand = CreateFunktionsCommand(FunktionsType.TABLETAllePosWaehlen, True)
        KeinePosWaehlenCommand = CreateFunktionsCommand(FunktionsType.TABLETKeinePosWaehlen, True)

    End Sub

#End Region

#Region "PROPERTIES"

    Public Property AllePosWaehlenCommand As FunktionsCommand
    Public Property KeinePosWaehlenCommand As FunktionsCommand
    Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)
    Public Property TABLETAbrechnenMenueOptionen As TABLETAbrechnenMenueOptionenViewModel
    Public Property WeiterCommand As New Command(AddressOf weiter)
    Public Property TakeAllOfItem As New Command(Of GeparktePosition)(AddressOf AllOfItem)
    Public Property TakeNothingOfItem As New Command(Of GeparktePosition)(AddressOf NothingOfItem)
    ''' <summary>
    ''' The label follows the quick-close setting: "Abschluss" when SchnellAbschluss is on,
    ''' otherwise "Weiter".
    ''' </summary>
    Public ReadOnly Property WeiterCommandText As String
        Get
            If Client.EinstellungenKassa.SchnellAbschluss Then
                Return "Abschluss"
            Else
                Return "Weiter"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Select-all is enabled only while the view of available positions still has entries, and
    ''' select-none only while the take-over view has any.
    ''' </summary>
    Public ReadOnly Property AllePosWaehlenEnabled As Boolean
        Get
            Return Client.ParkFunktion.TabletViewVorhandenePositionen.ViewCount > 0
        End Get
    End Property

    Public ReadOnly Property KeinePosWaehlenEnabled As Boolean
        Get
            Return Client.ParkFunktion.TabletViewUebernahmePositionen.ViewCount > 0
        End Get
    End Property

#End Region

#Region "METHODS"

    Private Sub SetWaehlenEnabled(sender As Object, e As EventArgs)
        OnPropertyChanged("AllePosWaehlenEnabled")
        OnPropertyChanged("KeinePosWaehlenEnabled")
    End Sub

    ''' <summary>
    ''' The first press on an unmarked position only sets Uebernehmen. A press on a position that is
    ''' already marked takes the full quantity. For example, with Menge 3 and MengeUebernehmen 1,
    ''' the quantity becomes 3.
    ''' </summary>
    Private Sub AllOfItem(Sender As GeparktePosition)
        If Sender.Uebernehmen Then
            Sender.MengeUebernehmen = Sender.Menge
        Else
            Sender.Uebernehmen = True
        End If
    End Sub

    Private Sub NothingOfItem(Sender As GeparktePosition)
        Sender.Uebernehmen = False
    End Sub

    ''' <summary>
    ''' Each type is checked separately, and any other function type does nothing here.
    ''' </summary>
    Protected Overrides Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)

        If Funktion.Type = FunktionsType.TABLETAllePosWaehlen Then
            AllePosWaehlen()
        End If

        If Funktion.Type = FunktionsType.TABLETKeinePosWaehlen Then
            KeinePosWaehlen()
        End If

    End Sub

    Public Shared Sub Anzeigen()
        If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETAbrechnenViewModel)) Then
            TABLETMainViewModel.Current.ActiveViewModel = New TABLETAbrechnenViewModel(TABLETMainViewModel.Current.Client)
        End If
    End Sub

    Private Sub AllePosWaehlen()
        Client.ParkFunktion.ChangeAuswahlAlle(True)
    End Sub

    Private Sub KeinePosWaehlen()
        Client.ParkFunktion.ChangeAuswahlAlle(False)
    End Sub

    ''' <summary>
    ''' Discards the split selection made on this screen before leaving, so it does not carry over
    ''' to the next visit.
    ''' </summary>
    Private Sub Abbrechen()
        'Bons splitten Reseten
        Client.ParkFunktion.ResetBonSplitten()

        'zurück zum Start
        TABLETMainViewModel.Current.ZurueckZuEinstieg()
    End Sub

    Private Sub weiter()
        Client.TABLETViewSteuerung.ViewAbrechnenWeiter()
    End Sub

#End Region


End Class
End Namespace

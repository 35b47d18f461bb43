' Backs the tablet entry screen, where parked bills and tables are picked and register functions
' are started. Function buttons are built with CreateFunktionsCommand and come back through the
' FunktionAusfuehren override. Plain commands hand straight off to Client subsystems
' (ParkFunktion, TABLETViewSteuerung, WechselGeld, Tagesabschluss) or open other tablet dialogs.
' The override keeps the Kassa and Schliessen popup menus mutually exclusive, and it closes both
' before any other function reaches the base class. Picking a table or parked bill goes through
' ParkFunktion.GeparkterBonGewaehlt, and a new bill then gets a naming dialog.
Imports MIVETIA.Caching.Client

Namespace POS.Touch

Public Class TABLETEinstiegViewModel
    Inherits POSViewModelBase

#Region "Contruktor"
    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient)

        PositionenAbrechnenCommand = CreateFunktionsCommand(FunktionsType.TABLETPositionenAbrechnen, True)
        PositionenErfassenCommand = CreateFunktionsCommand(FunktionsType.TABLETPositionenErfassen, True)
        KassaDropDownCommand = CreateFunktionsCommand(FunktionsType.KassaDropDown)
        EinstellungenCommand = CreateFunktionsCommand(FunktionsType.KassenEinstellungen, True)
        SchliessenDropDownCommand = CreateFunktionsCommand(FunktionsType.FensterSchliessenDropDown)
        KassaSchließenCommand = CreateFunktionsCommand(FunktionsType.FensterSchliessen, True)
        ProgrammbendenCommand = CreateFunktionsCommand(FunktionsType.ProgrammBeenden, True)
        NullbelegCommand = CreateFunktionsCommand(FunktionsType.Nullbeleg)
        FertigCommand = CreateFunktionsCommand(FunktionsType.BonParken, True)

        ' VerkaeuferWaehlenCommand already exists here because VB runs property initializers after
        ' MyBase.New and before the rest of the constructor body. It is disabled only when
        ' POSDeviceSettings equals 2.
        VerkaeuferWaehlenCommand.Enabled = Not (Client.EinstellungenKassa.POSDeviceSettings = 2)
    End Sub

#End Region

#Region "Overrides"
#End Region

#Region "Private Functions"

#End Region

#Region "Properties"
    Property PositionenAbrechnenCommand As FunktionsCommand
    Property PositionenErfassenCommand As FunktionsCommand
    Property FertigCommand As FunktionsCommand
    ''' <summary>
    ''' These Command properties are assigned by their initializers, so they are set before the
    ''' constructor body runs, unlike the FunktionsCommand properties.
    ''' </summary>
    Property AbbrechenCommand As Command = New Command(AddressOf BonParkenAbbrechen)
    Property TischBereichViewerNextPageCommand As Command = New Command(AddressOf TischBereichViewerNextPage)
    Property TischBereichViewerPreviousPageCommand As Command = New Command(AddressOf TischBereichViewerPreviousPag)
    Property TischeViewerNextPageCommand As Command = New Command(AddressOf TischeViewerNextPage)
    Property TischeViewerPreviousPageCommand As Command = New Command(AddressOf TischeViewerPreviousPage)
    Property BonAuswahlCommand As Command(Of Object) = New Command(Of Object)(AddressOf GeparkterBonGewaehlt)
    Property VerkaeuferWaehlenCommand As Command = New Command(AddressOf VerkaeuferWaehlen)
    Property WechselgeldCommand As Command = New Command(AddressOf Wechselgeld)
    Property BonWiederholenStornoCommand As Command = New Command(AddressOf BonWiederholenStorno)
    Property FreiDefButtonCommand As Command = New Command(AddressOf FreiDefButton)
    Property TagesabschlussCommand As Command = New Command(AddressOf Tagesabschluss)

    Property EinstellungenCommand As FunktionsCommand
    Property SchliessenDropDownCommand As FunktionsCommand
    Property KassaDropDownCommand As FunktionsCommand
    Property KassaSchließenCommand As FunktionsCommand
    Property ProgrammbendenCommand As FunktionsCommand
    Property NullbelegCommand As FunktionsCommand

#End Region

#Region "Private Functions"

    Private Sub BonParkenAbbrechen()
        Client.TABLETViewSteuerung.BonParkenAbbrechen()
    End Sub

    ''' <summary>
    ''' Only parking and the two dropdown toggles are handled here; every other function type falls
    ''' through to the base implementation.
    ''' </summary>
    Protected Overrides Sub FunktionAusfuehren(Of T As {IFunktionsButton})(ByVal Funktion As T)

        Select Case Funktion.Type
            Case FunktionsType.BonParken
                ' The flag is cleared before ParkenFertigstellen so that parking is finished with
                ' positions no longer being taken.
                Client.ParkFunktion.PositionenAufnehmen = False

                Client.ParkFunktion.ParkenFertigstellen(False)

            ' This toggles the close menu. Opening it first closes the Kassa menu, so if Kassa is
            ' open, one press leaves Kassa closed and Close open.
            Case FunktionsType.FensterSchliessenDropDown
                If Client.ClosePopupMenue_Open Then
                    Client.ClosePopupMenue_Open = False
                Else
                    Client.KassaPopupMenue_Open = False
                    Client.ClosePopupMenue_Open = True
                End If

            ' This is the mirror of the close-menu toggle: opening the Kassa menu always closes
            ' the close menu first.
            Case FunktionsType.KassaDropDown
                If Client.KassaPopupMenue_Open Then
                    Client.KassaPopupMenue_Open = False
                Else
                    Client.ClosePopupMenue_Open = False
                    Client.KassaPopupMenue_Open = True
                End If
            ' Any other function dismisses both popup menus before the base class executes it.
            Case Else
                Client.KassaPopupMenue_Open = False
                Client.ClosePopupMenue_Open = False
                MyBase.FunktionAusfuehren(Funktion)
        End Select

    End Sub

    Private Sub TischBereichViewerNextPage()
        Client.ParkFunktion.TabletTischBereicheViewer.NextPage()
    End Sub

    Private Sub TischBereichViewerPreviousPag()
        Client.ParkFunktion.TabletTischBereicheViewer.PreviousPage()
    End Sub

    Private Sub TischeViewerNextPage()
        Client.ParkFunktion.TischeViewer.NextPage()
    End Sub

    Private Sub TischeViewerPreviousPage()
        Client.ParkFunktion.TischeViewer.PreviousPage()
    End Sub

    Private Sub VerkaeuferWaehlen()
        TABLETKassierAuswahlViewModel.Anzeigen()
    End Sub

    Private Sub Wechselgeld()
        Client.WechselGeld.WechselgeldAnzeigen()
    End Sub

    Private Sub BonWiederholenStorno()
        TABLETBonWiederholenViewModel.Anzeigen()
    End Sub

    Private Sub FreiDefButton()
        TABLETFunktionsButtonDefinierenViewModel.Anzeigen()
    End Sub

    Private Sub Tagesabschluss()
        Client.Tagesabschluss.TagesabschlussAnzeigen()
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so the command invoker does not wait for the naming dialog. Values
    ''' that are neither ITisch nor IGeparkterBon are ignored.
    ''' </summary>
    Private Async Sub GeparkterBonGewaehlt(ByVal value As Object)
        If GetType(ITisch).IsAssignableFrom(value.GetType()) Then
            Dim objTisch As ITisch = DirectCast(value, ITisch)
            ' A table is resolved to the parked bill it carries, and no naming dialog is shown.
            Client.ParkFunktion.GeparkterBonGewaehlt(objTisch.GeparkterBon)
        ElseIf GetType(IGeparkterBon).IsAssignableFrom(value.GetType()) Then
            Dim objBon As IGeparkterBon = DirectCast(value, IGeparkterBon)

            If objBon.NeuerBon Then
                ' For a new bill, the multi-selection state is checked before the bill is
                ' selected.
                Client.ParkFunktion.CheckTABLETPositionenErfassen_MehrfachAuswahlState()
            End If

            Client.ParkFunktion.GeparkterBonGewaehlt(objBon)

            If objBon.NeuerBon Then
                ' The naming dialog for a new bill opens only after the bill has been selected in
                ' ParkFunktion.
                Dim TABLETBezeichnungGeparktenBonViewModel = Await MIVETIA.POS.Touch.DialogWindow.ShowDialogWindow(New TABLETBezeichnungGeparktenBonViewModel(Client, objBon), New TABLETBezeichnungGeparktenBonView)
            End If
        End If
    End Sub

#End Region

End Class

End Namespace

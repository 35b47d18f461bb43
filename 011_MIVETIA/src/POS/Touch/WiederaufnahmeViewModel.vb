' Drives the bill-splitting screen for parked positions. Per-position commands decide whether and
' how much of each IGeparktePosition is taken over. Screen-wide commands select all or none, print
' a waiter slip, delete, open the move dialog, save or go back, each through Client or
' Client.ParkFunktion. Back closes the window with True, while the finishing actions close it with
' False.
Imports System


Namespace POS.Touch
Public Class WiederaufnahmeViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        AllePosWaehlenCommand = New Command(AddressOf AllePosWaehlen)
        KeinePosWaehlenCommand = New Command(AddressOf KeinePosWaehlen)

        TakeAllOfItem = New Command(Of IGeparktePosition)(AddressOf AllOfItem)
        TakeNothingOfItem = New Command(Of IGeparktePosition)(AddressOf NothingOfItem)

        MengeVerringernCommand = New Command(Of IGeparktePosition)(AddressOf MengeVerringern)
        MengeErhoehenCommand = New Command(Of IGeparktePosition)(AddressOf MengeErhoehen)
        KellnerAusdruckCommand = New Command(AddressOf KellnerAusdruck)
        AuswahlLoeschenCommand = New Command(AddressOf AuswahlLoeschen)
        UmparkenCommand = New Command(AddressOf UmparkenDelegate)
        SpeichernCommand = New Command(AddressOf Speichern)
        ZurueckCommand = New Command(AddressOf Zurueck)
        Me.Titel = "Bon splitten"

    End Sub

    '___________________ Kommandos ___________________
    Public Property AllePosWaehlenCommand As Command
    Public Property KeinePosWaehlenCommand As Command

    Public Property TakeAllOfItem As Command(Of IGeparktePosition)
    Public Property TakeNothingOfItem As Command(Of IGeparktePosition)

    Public Property MengeVerringernCommand As Command(Of IGeparktePosition)
    Public Property MengeErhoehenCommand As Command(Of IGeparktePosition)

    Public Property KellnerAusdruckCommand As Command
    Public Property AuswahlLoeschenCommand As Command
    Public Property UmparkenCommand As Command
    Public Property SpeichernCommand As Command
    Public Property ZurueckCommand As Command

    ''' <summary>
    ''' The first tap only marks the position for takeover; a second tap fills in the whole
    ''' quantity. Example: Menge 3, already marked with MengeUebernehmen 1 → MengeUebernehmen
    ''' becomes 3.
    ''' </summary>
    Private Sub AllOfItem(Sender As IGeparktePosition)
        If Sender.Uebernehmen Then
            Sender.MengeUebernehmen = Sender.Menge
        Else
            Sender.Uebernehmen = True
        End If
    End Sub

    ''' <summary>
    ''' Unmarking leaves MengeUebernehmen unchanged.
    ''' </summary>
    Private Sub NothingOfItem(Sender As IGeparktePosition)
        Sender.Uebernehmen = False
    End Sub

    Private Sub MengeVerringern(GeparktePos As IGeparktePosition)
        GeparktePos.MengeUebernahmeVerringern()
    End Sub

    Private Sub MengeErhoehen(GeparktePos As IGeparktePosition)
        GeparktePos.MengeUebernahmeErhoehen()
    End Sub

    Private Sub AllePosWaehlen()
        Me.Client.ParkFunktion.ChangeAuswahlAlle(True)
    End Sub

    Private Sub KeinePosWaehlen()
        Me.Client.ParkFunktion.ChangeAuswahlAlle(False)
    End Sub

    ''' <summary>
    ''' After printing, the park popup and park window flags are cleared so the parking UI does not
    ''' reappear once this screen closes.
    ''' </summary>
    Private Sub KellnerAusdruck()
        Me.Client.KellnerAusdruck()
        Me.Client.ParkenPopupMenu = False
        Me.Client.ParkFunktion.FensterAnzeigen = False
        Me.Close(False)
    End Sub
    Private Sub AuswahlLoeschen()
        ' Deletion happens only after the user answers Yes; No leaves the screen open and
        ' unchanged.
        If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Wollen Sie diese geparkten Positionen löschen?") Then
            Me.Client.GeparktePositionenLoeschen()
            Me.Close(False)
        End If
    End Sub

    Private Sub Zurueck()
        MyBase.Client.ParkFunktion.ParkenZurueck()
        Me.Close(True)
    End Sub

    Private Sub Speichern()
        MyBase.Client.ParkFunktion.ParkenFertigstellen(True)
        Me.Close(False)
    End Sub

    ''' <summary>
    ''' Waits for the move dialog; a True result means the parked positions were handled there, so
    ''' this screen closes as well.
    ''' </summary>
    Private Async Sub UmparkenDelegate()
        Dim retval As Boolean = Await DialogWindow.ShowDialogWindow(New UmparkenViewModel(Me.Client), New UmparkenView, True)
        If retval Then Me.Close(False)
    End Sub
End Class
End Namespace

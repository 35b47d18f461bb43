' Tablet screen for entering the actual cash balance during the daily closing. It edits
' Client.Tagesabschluss inside a BeginEdit/EndEdit pair. TagesabschlussBeginEdit opens the edit,
' Übernehmen commits it and calls SetIstKassastand, and Abbrechen rolls it back and returns to the
' daily-closing display.
Namespace POS.Touch

    Public Class TABLETISTKassaStandViewModel
        Inherits POSViewModelBase


        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)

            MyBase.New(CurrentClient)
            Me.Titel = "Ist-Kassastand"
            Me.NumericKeyPad = New NumericKeyPadViewModel(Me.Client, False, True)
            Me.ZeichenLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf Me.FunktionAusfuehren)
        End Sub

        Public Property ZeichenLoeschenCommand As FunktionsCommand
        Public Property NumericKeyPad As NumericKeyPadViewModel

        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETISTKassaStandViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETISTKassaStandViewModel(TABLETMainViewModel.Current.Client)
            End If
        End Sub


        Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)
        Public Property ÜbernehmenCommand As New Command(AddressOf Übernehmen)

        Private Sub Abbrechen()
            ' CancelEdit is called only when an edit is open. Setting Anzeigen to True shows the
            ' daily closing again, undoing the Anzeigen = False set by ISTKassenstand in the
            ' daily-closing view.
            If Me.Client.Tagesabschluss.EditInProgress Then
                Me.Client.Tagesabschluss.CancelEdit()
            End If
            Me.Client.Tagesabschluss.Anzeigen = True
        End Sub

        Private Sub Übernehmen()
            ' The edit is committed before SetIstKassastand runs.
            If Me.Client.Tagesabschluss.EditInProgress Then
                Me.Client.Tagesabschluss.EndEdit()
            End If
            Me.Client.Tagesabschluss.SetIstKassastand()

        End Sub

        Public Sub TagesabschlussBeginEdit()

            ' Guarded so that repeated calls do not begin a second edit while one is already open.
            If Not Me.Client.Tagesabschluss.EditInProgress Then
                Me.Client.Tagesabschluss.BeginEdit()
            End If

        End Sub

    End Class

End Namespace

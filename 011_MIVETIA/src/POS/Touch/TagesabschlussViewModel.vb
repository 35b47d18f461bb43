' Runs the day-end closing screen: an abstract base binds the cancel, close-day and print-journal
' commands to handlers that a subclass overrides, and the concrete class carries them out through
' Client.Tagesabschluss. The constructor opens an edit on the day-end settings. Each action first
' saves the print options if they were changed. Cancel ends that edit with CancelEdit; a
' successful day-end ends it with EndEdit.
Imports System
Namespace POS.Touch


''' <summary>
''' Commands are built in the base constructor from MustOverride handlers, so pressing them always
''' runs the subclass override through virtual dispatch.
''' </summary>
Public MustInherit Class TagesabschlussBaseViewModel
    Inherits POSViewModelBase
    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)
        AbbrechenCommand = New Command(AddressOf Abbrechen)
        TagesabschlussCommand = New Command(AddressOf TagesabschlussDurchfuehren)
        TagesjournalDruckenCommand = New Command(AddressOf TagesjournalDrucken)
    End Sub

    Public Property AbbrechenCommand As Command
    Public Property TagesabschlussCommand As Command
    Public Property TagesjournalDruckenCommand As Command

    Public MustOverride Sub Abbrechen()
    Public MustOverride Sub TagesabschlussDurchfuehren()

    Public MustOverride Sub TagesjournalDrucken()
End Class

Public Class TagesabschlussViewModel
    Inherits TagesabschlussBaseViewModel
    Public Property NumericKeyPad As NumericKeyPadViewModel = Nothing
    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        ' The title shows Tagesdatum as weekday name, then day, month and four-digit year
        ' separated by dots; the weekday name follows the current culture.
        Me.Titel = String.Format("Tagesabschluss {0:dddd, dd.MM.yyyy}", MyBase.Client.Tagesabschluss.Tagesdatum)
        NumericKeyPad = New NumericKeyPadViewModel(Me.Client, True, True)

        ZeichenLoeschenCommand = MyBase.CreateFunktionsCommand(FunktionsType.ZeichenLoeschen)

        ' This BeginEdit is closed only by CancelEdit in Abbrechen or EndEdit after a successful
        ' day-end; printing the journal leaves the edit open.
        Client.Tagesabschluss.EinstellungenTagesabschluss.BeginEdit()
    End Sub
    Public Property ZeichenLoeschenCommand As FunktionsCommand

    Public Overrides Sub Abbrechen()
        ' Changed print options are kept even when the user cancels, because they are saved before
        ' the edit is rolled back below.
        If MyBase.Client.Tagesabschluss.EinstellungenTagesabschluss.HasChanges Then
            'es wurden Druckoptionen geändert
            Client.Tagesabschluss.DruckOptionenSpeichern()
        End If
        MyBase.Client.Tagesabschluss.TagesabschlussSchliessen()
        If Client.Tagesabschluss.EinstellungenTagesabschluss.EditInProgress Then
            Client.Tagesabschluss.EinstellungenTagesabschluss.CancelEdit()
        End If
        Me.Close(True)
    End Sub

    Public Overrides Sub TagesabschlussDurchfuehren()
        If MyBase.Client.Tagesabschluss.EinstellungenTagesabschluss.HasChanges Then
            'es wurden Druckoptionen geändert
            MyBase.Client.Tagesabschluss.DruckOptionenSpeichern()
        End If

        ' When the day-end reports failure, the window stays open with the edit still in progress,
        ' so the user can retry or cancel.
        If MyBase.Client.Tagesabschluss.TagesabschlussDurchfuehren Then
            If Client.Tagesabschluss.EinstellungenTagesabschluss.EditInProgress Then
                Client.Tagesabschluss.EinstellungenTagesabschluss.EndEdit()
            End If
            Me.Close(False)
        End If
    End Sub


    Public Overrides Sub TagesjournalDrucken()
        If MyBase.Client.Tagesabschluss.EinstellungenTagesabschluss.HasChanges Then
            'es wurden Druckoptionen geändert
            MyBase.Client.Tagesabschluss.DruckOptionenSpeichern()
        End If

        ' The journal is printed without closing the window, so a day-end can still follow.
        MyBase.Client.Tagesabschluss.TagesjournalDrucken()
    End Sub

  
End Class
End Namespace

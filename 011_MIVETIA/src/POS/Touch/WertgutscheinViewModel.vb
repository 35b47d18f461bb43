' Drives the dialog for selling a Wertgutschein, working on the client's AusgabeWertgutschein data
' through a numeric keypad and a backspace command. Saving validates that data, closes the dialog,
' then asks the client to show the closing screen. Cancelling resets the values and notifies the
' client with Schliessen.
Namespace POS.Touch
Public Class WertgutscheinViewModel
    Inherits POSViewModelBase


    Public Sub New(ByVal CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)
        Titel = "Ausgabe (Verkauf) Wertgutschein"

        'Wertgutscheinnummer und Betrag erfassen
        NumericKeyPad = New NumericKeyPadViewModel(Client, True, True)
        ' The backspace button is routed through the generic FunktionAusfuehren handler rather
        ' than a dedicated method.
        ZeichenLoeschenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf FunktionAusfuehren(Of IFunktionsButton))
    End Sub

    Public Property AbbrechenCommand As Command = New Command(AddressOf Abbrechen)
    Public Property SpeichernCommand As Command = New Command(AddressOf Speichern)
    Public Property NumericKeyPad As NumericKeyPadViewModel
    Public Property ZeichenLoeschenCommand As FunktionsCommand

    Private Sub Abbrechen()
        Try
            Client.AusgabeWertgutschein.ResetWerte()
            ' Values are reset before the client is notified with Schliessen, so the client sees
            ' cleared data.
            Client.OnAusgabeWertgutschein(OptionContext.Schliessen)
            Me.Close(True)
        Catch ex As Exception
            UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub Speichern()
        Try
            'Gutscheindaten validieren
            Client.AusgabeWertgutschein.ValidateObject()

            'Bon wieder anzeigen
            Me.Close(False)

            'Abschluss zeigen
            Client.OnAusgabeWertgutschein(OptionContext.AbschlussAnzeigen)
        Catch ex As Exception
            UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub
End Class
End Namespace

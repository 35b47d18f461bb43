' Admin unlock prompt with its own on-screen keyboard. The confirm command and the Enter key both
' ask the client's AdminViewSteuerung to check the entered code, and a failed check shows an error
' box.
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class AdminEingabeaufforderungBereichViewModel
    Inherits POSViewModelBase

    Public Sub New(CurrentClient As Client.POSClientBase)
        MyBase.New(CurrentClient)

        Me.KeyboardBereich = New KeyboardDialogViewModel(CurrentClient)

    End Sub

    Public Property BestaetigenCommand As New Command(AddressOf EingabeBestaetigen)


    Public Property KeyboardBereich As KeyboardDialogViewModel

    Private Sub EingabeBestaetigen()
        If Not Me.Client.AdminViewSteuerung.Eingabebestätigen Then
            CacheContainer.UIFunctions.ShowMessageBoxError("Der Code zum Entsperren ist falsch!")
        End If
    End Sub

    Public Sub KeyDown_Delegate(sender As Object, e As Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Windows.Input.Key.Escape
                ' Escape is only marked handled, so it travels no further up the routed event
                ' chain, and nothing else happens.
                e.Handled = True

            Case Windows.Input.Key.Enter
                EingabeBestaetigen()

        End Select
    End Sub

End Class
End Namespace

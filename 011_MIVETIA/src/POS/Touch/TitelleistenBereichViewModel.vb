Imports MIVETIA.POS.Client

Namespace POS.Touch
''' <summary>
''' Exposes two title-bar commands whose handlers act through the client handed to the base class.
''' </summary>
Public Class TitelleistenBereichViewModel
    Inherits POSViewModelBase

    Public Property NotizAufrufCommand As Command
    Public Property KeinKundeCommand As Command

    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)
        ' Both commands are set here, before any binding can read them.
        NotizAufrufCommand = New Command(AddressOf NotizAufruf)
        KeinKundeCommand = New Command(AddressOf KeinKunde)
    End Sub


    Private Sub KeinKunde()
        ' Passing Nothing as the customer clears the current choice.
        MyBase.Client.KundeAuswaehlen(Nothing, False)
    End Sub

    'Notiz aufrufen
    Private Async Sub NotizAufruf()
        ' Async Sub lets the command return while the notes dialog is still open.
        Await DialogWindow.ShowDialogWindow(New KundenNotizenViewModel(Me.Client), New KundenNotizenView, True)
    End Sub

End Class
End Namespace

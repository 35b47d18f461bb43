' Concrete change-money screen that passes True for WhiteBackground. OK and cancel forward to the
' client's WechselGeld object and don't close the view themselves.
Namespace POS.Touch
Public Class WechselgeldViewModel
    Inherits WechselgedlBaseViewModel

    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient, True)
        Titel = "Wechselgeld eingeben"
    End Sub

    Public Overrides Sub WechselgeldOK()
        Me.Client.WechselGeld.WechselgeldSpeichern()
    End Sub

    Public Overrides Sub Abbrechen()
        Me.Client.WechselGeld.WechselgeldAbbrechen()
    End Sub

End Class
End Namespace

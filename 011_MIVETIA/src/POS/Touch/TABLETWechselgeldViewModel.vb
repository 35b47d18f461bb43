Namespace POS.Touch

    ''' <summary>
    ''' Change float screen. Both cancel and confirm are handed to the client's WechselGeld object.
    ''' </summary>
    Public Class TABLETWechselgeldViewModel
        Inherits WechselgedlBaseViewModel

        ''' <summary>
        ''' Every tablet instance passes the fixed value False to the base constructor, alongside
        ''' the given client.
        ''' </summary>
        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient, False)
        End Sub

        ''' <summary>
        ''' Shows the screen by first asking the main view model to select an existing instance of
        ''' this type; only if that returns False is a new one built for the main view model's
        ''' current client and set as the active view model.
        ''' </summary>
        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETWechselgeldViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETWechselgeldViewModel(TABLETMainViewModel.Current.Client)
            End If

        End Sub


        Public Overrides Sub Abbrechen()
            Me.Client.WechselGeld.WechselgeldAbbrechen()
        End Sub

        Public Overrides Sub WechselgeldOK()
            Me.Client.WechselGeld.WechselgeldSpeichern()
        End Sub
    End Class
End Namespace

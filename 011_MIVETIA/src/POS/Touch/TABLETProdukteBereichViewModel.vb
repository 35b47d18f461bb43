' Tablet product area that routes button presses to the client. Page commands page
' Client.ProduktButtonViewer, and the navigation commands step back one navigation level or clear
' the current navigation button. A product button press is passed to Client.ProduktButtonGewaehlt.
Namespace POS.Touch
    Public Class TABLETProdukteBereichViewModel
        Inherits POSViewModelBase

        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)
        End Sub
        Public Property ProduktButtonViewerNextPageCommand As New Command(AddressOf NextPage)
        Public Property ProduktButtonViewerPreviousPageCommand As New Command(AddressOf PreviousPage)

        Public Property ProduktButtonCommand As New Command(Of IProduktButton)(AddressOf ProduktCommandAction)
        Private Sub NextPage()

            Me.Client.ProduktButtonViewer.NextPage()
        End Sub
        Private Sub PreviousPage()
            Me.Client.ProduktButtonViewer.PreviousPage()
        End Sub

        Public Property SelectPreviousNavigationsEbeneCommand As New Command(AddressOf SelectPreviousNavigationsEbene)
        Public Property ZurueckZumErfassenEinstiegCommand As New Command(AddressOf ZurueckZumErfassenEinstieg)


        Private Sub SelectPreviousNavigationsEbene()
            Me.Client.SelectPreviousNavigationsEbene()
        End Sub
        Private Sub ZurueckZumErfassenEinstieg()
            ' Unlike SelectPreviousNavigationsEbene, which goes back one level, this clears the
            ' current navigation button entirely.
            Me.Client.AktuellerNavigationsButton = Nothing
        End Sub
        ''' <summary>
        ''' Async Sub because Command takes a Sub. The command call returns at the first Await while
        ''' ProduktButtonGewaehlt continues.
        ''' </summary>
        Private Async Sub ProduktCommandAction(ProduktButton As IProduktButton)
            Await Me.Client.ProduktButtonGewaehlt(ProduktButton)

        End Sub


    End Class
End Namespace

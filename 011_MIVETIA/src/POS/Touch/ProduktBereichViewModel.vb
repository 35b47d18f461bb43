' Handles taps on the touch POS product tiles. Outside admin mode a tap goes to the sale flow; in
' admin mode it opens a dialog for defining the tile. The first class also pages the tile viewer.
' The favorite-tile dialog edits one button through the ProduktButtonDefinitionClient it is given,
' saves or deletes it through that client, and disposes the client when its window closes.
Namespace POS.Touch
    Public Class ProdukteBereichViewModel
        Inherits POSViewModelBase

        Public Property ProduktButtonViewerNextPageCommand As New Command(AddressOf NextPage)
        Public Property ProduktButtonViewerPreviousPageCommand As New Command(AddressOf PreviousPage)
        Public Property ProduktButtonCommand As New Command(Of IProduktButton)(AddressOf ProduktCommandAction)
        Public Property OptionenViewModel As OptionenViewModel = Nothing

        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)
            ' The options view model is built on the same POS client as this area.
            OptionenViewModel = New OptionenViewModel(Client)
        End Sub

        Private Sub NextPage()
            Client.ProduktButtonViewer.NextPage()
        End Sub
        Private Sub PreviousPage()
            Client.ProduktButtonViewer.PreviousPage()
        End Sub

        ''' <summary>
        ''' In admin mode a tap does nothing when no navigation button is selected. A Warengruppe
        ''' tile opens its definition dialog only under the Uebersicht navigation. Any tile opens
        ''' the favorite dialog only under Favorit, and only when the navigation level holds exactly
        ''' one item. All other admin combinations are ignored.
        ''' </summary>
        Private Async Sub ProduktCommandAction(ProduktButton As IProduktButton)
            If Client.AdminModus Then
                If Client.AktuellerNavigationsButton Is Nothing Then
                Else
                    If Client.AktuellerNavigationsButton.Type = NavigationsButtonType.Uebersicht AndAlso ProduktButton.Type = ProduktButtonType.Warengruppe Then
                        WarengruppeKachelDefinierenDialog(New WarengruppeKachelDefinierenDialogViewModel(Client.CreateWarengruppeDefinitionClient(ProduktButton, Client.EinstellungenKassa)))
                    ElseIf Client.AktuellerNavigationsButton.Type = NavigationsButtonType.Favorit Then
                        If Client.NavigationsEbeneItems.Count = 1 Then
                            FavoritKachelDefinierenDialog(New FavoritKachelDefinierenDialogViewModel(Client.CreateProduktButtonDefinitionClient(ProduktButton)))
                        End If
                    End If
                End If
            Else
                Await Client.ProduktButtonGewaehlt(ProduktButton)
            End If
        End Sub

        Private Async Sub WarengruppeKachelDefinierenDialog(VM As WarengruppeKachelDefinierenDialogViewModel)
            Await DialogWindow.ShowDialogWindow(VM, New WarengruppeKachelDefinierenDialogView)
        End Sub

        Private Async Sub FavoritKachelDefinierenDialog(VM As FavoritKachelDefinierenDialogViewModel)
            Await DialogWindow.ShowDialogWindow(VM, New FavoritKachelDefinierenDialogView)
        End Sub

    End Class

    Public Class FavoritKachelDefinierenDialogViewModel
        Inherits ViewModelBase

        Public Property SpeichernCommand As New Command(AddressOf Speichern)
        Public Property TastaturCommand As New Command(AddressOf Tastatur)
        Public Property LoeschenCommand As New Command(AddressOf Loeschen)

        Private _objClient As Client.ProduktButtonDefinitionClient = Nothing
        Public ReadOnly Property Client As Client.ProduktButtonDefinitionClient
            Get
                Return _objClient
            End Get
        End Property

        Public Sub New(CurrentClient As Client.ProduktButtonDefinitionClient)
            MyBase.New()
            _objClient = CurrentClient
            Titel = "Kachel definieren"
        End Sub


        ''' <summary>
        ''' The dialog owns its definition client, so the client is disposed however the window was
        ''' closed.
        ''' </summary>
        Private Sub FavoritKachelDefinierenDialogViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
            Client.Dispose()
        End Sub

        ''' <summary>
        ''' The window closes only after Client.Speichern completes. If it throws, the message is
        ''' shown and the dialog stays open with the edits intact.
        ''' </summary>
        Public Async Sub Speichern()
            Try
                Await Client.Speichern
                Close(False)
            Catch ex As Exception
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            End Try
        End Sub

        Private Async Sub Tastatur()
            ' The keyboard starts with the button's current optional text and is limited to
            ' Client.String_Max_Length.
            Dim VM As New KeyboardDialogViewModel("Anzeigetext:", Client.ProduktButton.TextOptional, Client.String_Max_Length, Client.POSClient)
            VM.Titel = "Kachel definieren"
            ' The text is copied back to the button only when the keyboard raises
            ' EingabeTextUebernehmen; otherwise TextOptional keeps its old value.
            AddHandler VM.EingabeTextUebernehmen, Sub(sender, e)
                                                      Client.ProduktButton.TextOptional = VM.EingabeText
                                                  End Sub
            Await KeyboardWindow.ShowKeyboardWindow(VM)
        End Sub

        ''' <summary>
        ''' Nothing is deleted unless the user answers Yes. As with saving, a failure shows the
        ''' error and leaves the dialog open.
        ''' </summary>
        Private Async Sub Loeschen()
            Try
                If MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie diesen Button wirklich löschen?") Then
                    Await Client.Loeschen
                    Close(False)
                End If
            Catch ex As Exception
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            End Try
        End Sub

    End Class


End Namespace

' Lists earlier cash sales on the tablet so one can be repeated or cancelled. Anzeigen reuses an
' open instance or creates a POSBelegInfoClient asynchronously. It then either disposes that
' client when there are no receipts or hands it to a new view model. That view model owns the
' client from then on and disposes it when it closes. Selecting and cancelling both act on the
' client's SelectedBeleg and close the view afterwards, and errors are shown via ShowException.
Imports MIVETIA.Caching.Client
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class TABLETBonWiederholenViewModel
	Inherits ViewModelBase

	Public Sub New(ByVal CurrentClient As POSBelegInfoClient)
		_objClient = CurrentClient
	End Sub

	Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)
	Public Property BonAuswaehlenCommand As New Command(AddressOf BonAuswaehlen)
	Public Property BonStornoCommand As New Command(AddressOf BonStorno)

	Private _objClient As POSBelegInfoClient = Nothing
	Public ReadOnly Property Client As POSBelegInfoClient
		Get
			Return _objClient
		End Get
	End Property

	Private Sub Abbrechen()
		'zurück zum Start
		TABLETMainViewModel.Current.ZurueckZuEinstieg()
	End Sub

	''' <summary>
	''' Ends the client's lifetime, because this view model took ownership of it in the constructor.
	''' </summary>
	Private Sub TabletBonWiederholenViewModel_Closed(sender As Object, e As EventArgs) Handles Me.Closed
		Me.Client.Dispose()
	End Sub

	Public Shared Async Sub Anzeigen()
		' An existing instance is selected, so no second client is created.
		If TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETBonWiederholenViewModel)) Then
			Exit Sub
		End If

		Try

			Dim objClient = Await TABLETMainViewModel.Current.Client.CreatePOSBelegInfoClient(False)
			If objClient.Belege.Count = 0 Then
				' No view model takes over the client on this path, so it is released here.
				objClient.Dispose()
                CacheContainer.UIFunctions.ShowMessageBoxInfo("Keine Barverkäufe zum Wiederholen vorgefunden!")
				Exit Sub
			End If

            TABLETMainViewModel.Current.ActiveViewModel = New TABLETBonWiederholenViewModel(objClient)
		Catch ex As Exception
			CacheContainer.UIFunctions.ShowException(ex)
		End Try
	End Sub

    Public Async Sub BonAuswaehlen()
        Try
            Await Client.BelegAuswaehlen()
            ' Closes only after the selection succeeded; on an exception the list stays open.
            Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

    Private Async Sub BonStorno()

		' Already-cancelled receipts and credit-note receipts are rejected before the note dialog
		' opens.
		If Client.SelectedBeleg.BereitsStorniert Then
			CacheContainer.UIFunctions.ShowMessageBoxError("Barverkauf wurde bereits storniert!")
			Exit Sub
		End If

		If Client.SelectedBeleg.IstStornoBeleg Then
			CacheContainer.UIFunctions.ShowMessageBoxError("Ein Storno-Beleg (Gutschrift) kann nicht storniert werden!")
			Exit Sub
		End If

		Try
			Await DialogWindow.ShowDialogWindow(New TABLETBonStornoNotizViewModel(Me.Client), New TABLETBonStornoNotizView)
			' The dialog result is not checked, so the view closes however the dialog ended.
			Close(False)
		Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try

	End Sub
End Class
End Namespace

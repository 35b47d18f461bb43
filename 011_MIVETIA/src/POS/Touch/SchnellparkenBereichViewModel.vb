Imports System.Collections.ObjectModel

Namespace POS.Touch
''' <summary>
''' Viewmodel zur Anzeige der Schnellparkknöpfe
''' </summary>
Public Class SchnellparkenBereichViewModel
	Inherits POSViewModelBase

	Sub New(ByVal CurrentClient As Client.POSClientBase)
		MyBase.New(CurrentClient)

		' Sellers are copied once, ordered by ID; later changes to the client's seller list do not
		' show here.
		For Each Verkaeufer In From v In CurrentClient.VerkaeuferCollection Order By v.ID
			_objSchnellparkenVerkaeuferCollection.Add(Verkaeufer)
		Next

	End Sub

    Public Property SchnellparkButtonCommand As New Command(Of IVerkaeufer)(AddressOf SchnellparkenCommandAction)
	''' <summary>
	''' "Ohne Bon kassieren": the quick closing, the whole amount in cash and closed at once, without
	''' the closing screen; an empty receipt is not closed.
	''' </summary>
	Public Property OhneBonKassierenCommand As New Command(AddressOf OhneBonKassieren)
	Protected _objSchnellparkenVerkaeuferCollection As New ObservableCollection(Of IVerkaeufer)
	''' <summary>
	''' The view gets a read-only wrapper over the same collection.
	''' </summary>
	Private _objSchnellparkenVerkaeuferCollectionReadOnly As New ReadOnlyObservableCollection(Of IVerkaeufer)(_objSchnellparkenVerkaeuferCollection)
	Public ReadOnly Property SchnellparkenVerkaeuferCollection As ReadOnlyObservableCollection(Of IVerkaeufer)
		Get
			Return _objSchnellparkenVerkaeuferCollectionReadOnly
		End Get
	End Property

	Private Sub OhneBonKassieren()
		If Client.Beleg.Positionen.Count > 0 Then Client.AbschlussAnzeigen(MIVETIA.POS.Client.POSClientBase.ArtAbschluss.SchnellAbschluss)
	End Sub

	Private Async Sub SchnellparkenCommandAction(Verkaeufer As IVerkaeufer)

		'Verkäufer muss nur eingegeben werden, wenn er ein Passwort hat und nicht gerade angemeldet ist
		If Client.Verkaeufer IsNot Verkaeufer AndAlso Not String.IsNullOrEmpty(Verkaeufer.Kennwort) Then
			Dim objKassierViewModel As New KassierWechselViewModel(Client, Verkaeufer, True)
			Dim objView As New KassierAuswahlView
			Await DialogWindow.ShowDialogWindow(objKassierViewModel, objView)
		Else
			' The current seller, or a seller without a password (null or empty), parks at once
			' without a dialog.
			Client.Schnellparken(Verkaeufer)
		End If

	End Sub

End Class

End Namespace

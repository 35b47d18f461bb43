' Backs a dialog that picks Outlook emails, or their attachments, to add as documents.
' Construction restores the saved add option and starts Initialize, which builds the OutlookHelper
' off the UI thread and then refreshes the grouped email list on the captured dispatcher. Changes
' to the helper's folder or focused email reload the list or drop the reference emails. The OK
' command checks the selection against the add option before closing.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports System.Windows.Threading
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.Email

Namespace ViewModel
	Public Class EmailViewModel
		Inherits MIVETIA.MaxxClient.ViewModel.ViewModelBase

		Private Const ErrorMessageNoAttachementSelected As String = "Für die Option 'nur Anhänge' muss zumindest ein Anhang ausgewählt werden."

		Public Sub New(ByVal messageService As MaxxClient.IMessageService, ByVal userSettings As IUserSettingsDocumentList)
			_MessageService = messageService
			_UserSettings = userSettings
			' Groups the email view by each item's GroupHeader property.
			EmailCollectionViewSource.GroupDescriptions.Add(New PropertyGroupDescription("GroupHeader"))
			' A stored value is restored only if it is above zero and names a defined option;
			' otherwise the AddEmail default from the field stays.
			If userSettings.EmailAddOption.HasValue AndAlso userSettings.EmailAddOption.Value > 0 AndAlso [Enum].IsDefined(GetType(EmailAddOption), userSettings.EmailAddOption.Value) Then
				Me.AddOption = CType(userSettings.EmailAddOption.Value, EmailAddOption)
			End If

			Me.Initialize()
		End Sub

		Private Sub OKDelegate()
			Try
				Dim count As Integer
				' In attachment mode the count passed to CheckMaxFiles is the number of
				' attachments, otherwise the number of emails.
				If Me.AddOption = EmailAddOption.AddAttachements Then
					count = Me.GetSelectedAttachements().Count()
					If count = 0 Then
						Me.MessageService.ShowErrorMessageBox(ErrorMessageNoAttachementSelected)
						Exit Sub
					End If
				Else
					count = Me.GetSelectedEmails().Count()
					If count = 0 Then
						Me.MessageService.ShowErrorMessageBox("Wählen Sie zuerst bitte mindestens ein Email aus.")
						Exit Sub
					End If
				End If

				' Any exception in this block, including one from CheckMaxFiles, keeps the dialog
				' open and is shown by the catch block.
				DocumentPropertiesViewModel.CheckMaxFiles(count)
				Me.Close(False)
			Catch ex As Exception
				Me.MessageService.ShowException(ex)
			End Try
		End Sub

		Private Sub CancelDelegate()
			Try
				Me.Close(True)
			Catch ex As Exception
				Me.MessageService.ShowException(ex)
			End Try
		End Sub

		Private Sub Outlook_PropertyChangedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
			If e.PropertyName.Equals("SelectedFolder") Then
				Me.RefreshEmailCollection()
			ElseIf e.PropertyName.Equals("SelectedEmailItem") Then
				' A new focused email discards the reference emails found so far.
				Me.ReferenceEmailsCollection.Clear()
			End If
		End Sub

		Public Function GetSelectedEmails() As IEnumerable(Of EmailItem)
			If Me.Outlook.SelectedFolder Is Nothing Then
				Return New EmailItem() {}
			Else
				Dim selectedEmailItems As New List(Of EmailItem)()
				Dim selectedEmail = Me.Outlook.SelectedFolder.EmailItems.Where(Function(i) i.IsSelected)
				' Checked emails take precedence, and the focused email is used only when none in
				' the folder is checked. Checked reference emails are appended either way, so no
				' checked emails, a focused email and 2 checked reference emails give 3 items.
				If selectedEmail.Count > 0 Then
					selectedEmailItems.AddRange(selectedEmail)
				ElseIf Me.Outlook.SelectedEmailItem IsNot Nothing Then
					selectedEmailItems.Add(Me.Outlook.SelectedEmailItem)
				End If

				selectedEmailItems.AddRange(Me.ReferenceEmails.Where(Function(i) i.IsSelected))

				Return selectedEmailItems
			End If
		End Function

		Public Function GetSelectedAttachements() As IEnumerable(Of AttachmentItem)
			If Me.Outlook.SelectedFolder Is Nothing Then
				Return New AttachmentItem() {}
			Else
				Dim selectedAttachements As New List(Of AttachmentItem)()
				For Each emailItem In Me.GetSelectedEmails()
					Dim attachements = emailItem.AttachmentItems.Where(Function(i) i.IsSelected)
					' Every selected email must have at least one checked attachment, otherwise
					' the whole call throws instead of returning a partial list.
					If (attachements.Count = 0) Then
						Throw New MIVETIA.MIVETIAException(ErrorMessageNoAttachementSelected)
					End If
					selectedAttachements.AddRange(attachements)
				Next
				Return selectedAttachements
			End If
		End Function

		Public Sub SelectMailAfterDoubleClick()
			' Unchecks all folder and reference emails and checks only the focused one, so
			' GetSelectedEmails then returns just that email.
			Dim selectedEmailItems = Me.Outlook.SelectedFolder.EmailItems.Where(Function(i) i.IsSelected)
			For Each selectedEmailItem In selectedEmailItems
				selectedEmailItem.IsSelected = False
			Next
			For Each selectedEmailItem In Me.ReferenceEmails
				selectedEmailItem.IsSelected = False
			Next

			Me.Outlook.SelectedEmailItem.IsSelected = True
		End Sub

		Private ReadOnly Property MessageService As IMessageService
			Get
				Return _MessageService
			End Get
		End Property

		Private ReadOnly Property UserSettings As IUserSettingsDocumentList
			Get
				Return _UserSettings
			End Get
		End Property

		''' <summary>
		''' Captured when the view model is created, so later Invoke calls run on the creating
		''' thread's dispatcher.
		''' </summary>
		Private Property CurrentDispatcher As Dispatcher = Dispatcher.CurrentDispatcher

		Private ReadOnly Property EmailCollection As New ObservableCollection(Of EmailItem)

		Public ReadOnly Property EmailCollectionViewSource As New CollectionViewSource With {.Source = Me.EmailCollection}

		Private ReadOnly Property ReferenceEmailsCollection As New ObservableCollection(Of EmailItem)

		''' <summary>
		''' Exposes the private reference list read-only; items are added to it only by
		''' SearchReferenceEmailsDelegate.
		''' </summary>
		Public ReadOnly Property ReferenceEmails As New ReadOnlyObservableCollection(Of MIVETIA.MaxxClient.Email.EmailItem)(Me.ReferenceEmailsCollection)

		Public ReadOnly Property Outlook As OutlookHelper
			Get
				Return _outlook
			End Get
		End Property

		Public Property AddOption As EmailAddOption
			Get
				Return _addOption
			End Get
			Set(value As EmailAddOption)
				' The option is written to the user settings only when SetProperty returns True.
				If Me.SetProperty(_addOption, value, "AddOption") Then
					Me.UserSettings.EmailAddOption = CInt(value)
				End If
			End Set
		End Property

		Public Property SearchReferenceEmailsIsBusy As Boolean
			Get
				Return _searchReferenceEmailsIsBusy
			End Get
			Set(value As Boolean)
				Me.SetProperty(_searchReferenceEmailsIsBusy, value, "SearchReferenceEmailsIsBusy")
			End Set
		End Property

		Public Property OKCommand As Command = New Command(AddressOf OKDelegate)

		Public Property CancelCommand As Command = New Command(AddressOf CancelDelegate)

		Public Property SearchReferenceEmailsCommand As Command = New Command(AddressOf SearchReferenceEmailsDelegate)

		Private Async Sub Initialize()
			Try
				' The helper is built on a worker thread, and the email refresh is then marshalled
				' back to the captured dispatcher because it modifies the collections bound to the
				' view.
				Await Task.Run(Sub()
								   Me.IsBusy = True
								   Me.SetProperty(_outlook, New OutlookHelper(), NameOf(Outlook))
								   AddHandler Me.Outlook.PropertyChanged, AddressOf Me.Outlook_PropertyChangedEventHandler

								   Me.IsBusy = False

								   Me.CurrentDispatcher.Invoke(AddressOf Me.RefreshEmailCollection)
							   End Sub)

			Catch ex As Exception
				' A failure during setup closes the dialog the same way as Cancel before showing
				' the error.
				Me.Close(True)
				Me.MessageService.ShowException(ex)
			End Try
		End Sub

		Private Async Sub SearchReferenceEmailsDelegate()
			Try
				Me.SearchReferenceEmailsIsBusy = True
				Me.ReferenceEmailsCollection.Clear()

				Dim referenceEmails As IEnumerable(Of EmailItem) = Nothing
				' The search runs off the UI thread. After the Await, the results are added on the
				' calling context and arrive pre-checked, so GetSelectedEmails includes them by
				' default.
				Await Task.Run(Sub() referenceEmails = Me.Outlook.GetReferenceEmails())

				For Each referenceEmail In referenceEmails
					referenceEmail.IsSelected = True
					Me.ReferenceEmailsCollection.Add(referenceEmail)
				Next

				Me.SearchReferenceEmailsIsBusy = False
			Catch ex As Exception
				Me.SearchReferenceEmailsIsBusy = False
				Me.MessageService.ShowException(ex)
			End Try
		End Sub

		Private _MessageService As IMessageService = Nothing
		Private _UserSettings As IUserSettingsDocumentList = Nothing
		''' <summary>
		''' Callers do not wait for this Async Sub. Both lists are cleared before the folder check,
		''' so they stay empty when no folder is selected.
		''' </summary>
		Private Async Sub RefreshEmailCollection()
			Me.EmailCollection.Clear()
			Me.ReferenceEmailsCollection.Clear()

			If Me.Outlook.SelectedFolder Is Nothing Then Exit Sub
			Try
				Me.IsBusy = True
				Await Task.Run(Sub()
								   ' Only the reload of folder items runs on a worker thread;
								   ' copying them into the bound collection and
								   ' SelectDefaultMailItem happen after the Await.
								   Me.Outlook.SelectedFolder.RefreshEmailItems()
							   End Sub)

				For Each item In Me.Outlook.SelectedFolder.EmailItems
					Me.EmailCollection.Add(item)
				Next

				Me.Outlook.SelectDefaultMailItem()

			Catch ex As Exception
				Me.IsBusy = False
				Me.MessageService.ShowException(ex)
			Finally
				Me.IsBusy = False
			End Try
		End Sub

		Private _outlook As OutlookHelper
		Private _addOption As EmailAddOption = EmailAddOption.AddEmail
		Private _searchReferenceEmailsIsBusy As Boolean
	End Class
End Namespace

' Wraps one document in a SharePoint library as an editable item: one constructor prepares a new
' upload from a DocumentCreationItem, the other reads an existing ListItem's file name, size, URL,
' folder, version stamps and taxonomy keywords. Metadata properties read and write named list
' fields through GetValue and SetValue. On save, ExecuteUpdateAsync first moves or renames an
' existing file whose name or folder changed, then runs the base update, which calls
' CreateNewSPListItem for new items and UpdateSPListItemFieldValues. File bytes go through
' GetBytesAsync, which keeps a local temp-file copy, while icons and thumbnails are cached once
' fetched.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net.Http
Imports System.Threading
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Utilities
Imports MIVETIA.DataAnnotations
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Taxonomy

Namespace Document
Public Class DocumentItem
	Inherits DocumentItemBase
	Implements IDocumentItem

	''' <summary>
	''' Supplies German month names for RWAnzeigeInMonatJahr.
	''' </summary>
	Private Shared ReadOnly _cultureInfoAT As CultureInfo = New CultureInfo("de-AT")

	''' <summary>
	''' Shared by every instance, so one lock guards the icon cache across all documents.
	''' </summary>
	Private Shared ReadOnly IconCacheLockObject As New Object
	''' <summary>
	''' Keyed by lower-cased file extension. Only successful downloads are stored, so a failed
	''' extension is requested again next time.
	''' </summary>
	Private Shared ReadOnly IconCache As New Dictionary(Of String, Byte())
	''' <summary>
	''' Set by CreateNewSPListItem so that UpdateSPListItemFieldValues can ask the context to load
	''' the uploaded file.
	''' </summary>
	Private UploadFile As Microsoft.SharePoint.Client.File = Nothing
	''' <summary>
	''' Holds the thumbnail after the first successful download, so later calls make no request.
	''' </summary>
	Private ThumbnailBytes As List(Of Byte) = Nothing
	''' <summary>
	''' Lets only one GetBytesAsync per instance touch the temp file at a time.
	''' </summary>
	Private ReadOnly SemaphoreSlim As SemaphoreSlim = New SemaphoreSlim(1, 1)

	Friend Shared Function FromSPListItem(listItem As ListItem, rootFolderServerRelativeUrl As String, documentLibrary As DocumentLibrary) As DocumentItem
		Return New DocumentItem(listItem, rootFolderServerRelativeUrl, documentLibrary)
	End Function

	Friend Sub New(documentCreationItem As DocumentCreationItem, documentLibrary As DocumentLibrary)
		' A new document has no list item yet, so only the library definition is passed to the
		' base.
		MyBase.New(documentLibrary.LibraryDefinition)
		_DocumentCreationItem = documentCreationItem
		_DocumentLibrary = documentLibrary
		Name = documentCreationItem.FileName
		DocumentDate = documentCreationItem.DocumentDate
		If Not documentCreationItem.FileContent Is Nothing Then
			' For an upload the size comes from the bytes in memory, because there is no
			' server-side size field yet.
			_FileSize = documentCreationItem.FileContent.Length
		End If
		' Preselects the first priority choice. With no choices, Priority stays empty and
		' UpdateSPListItemFieldValues may later fill in the field's default.
		If (Not documentLibrary.PriorityChoiceItems Is Nothing) AndAlso (documentLibrary.PriorityChoiceItems.Count > 0) Then
			Priority = documentLibrary.PriorityChoiceItems.First
		End If
	End Sub

	Private Sub New(listItem As ListItem, rootFolderServerRelativeUrl As String, documentLibrary As DocumentLibrary)
		MyBase.New(listItem, rootFolderServerRelativeUrl, documentLibrary.LibraryDefinition, True)
		Dim size As String = SPListItem("File_x0020_Size").ToString
		' A size that does not parse leaves _FileSize at 0.
		Long.TryParse(size, _FileSize)
		Guid.TryParse(SPListItem("UniqueId").ToString, _uniqueId)
		Name = SPListItem("FileLeafRef").ToString
		' FileRef is server-relative, so the server URL is put in front to build an absolute link.
		_url = $"{ListDefinition.Client.ServerUrl}{SPListItem("FileRef")}"
		If Not String.IsNullOrEmpty(Folder) Then
			' Finds the folder by exact, case-sensitive name. If no folder matches, FolderItem
			' stays Nothing.
			_folderItem = documentLibrary.FolderItems.Where(Function(f) f.Name.Equals(Folder)).FirstOrDefault
		End If
		_contentVersion = SPListItem("ContentVersion").ToString
		_docConcurrencyNumber = SPListItem("DocConcurrencyNumber").ToString
		For Each taxonomyField In KeywordManager.GetTaxonomyFieldValues(listItem)
			Dim termGuid = New Guid(taxonomyField.TermGuid)
			' A term that is not among the library's keyword choices is added with the extra True
			' flag; known terms use the two-argument constructor.
			If (From k In documentLibrary.KeywordChoiceItems Where k.TermGuid.Equals(termGuid)).Count = 0 Then
				KeywordItemCollection.Add(New KeywordItem(termGuid, taxonomyField.Label, True))
			Else
				KeywordItemCollection.Add(New KeywordItem(termGuid, taxonomyField.Label))
			End If
		Next
		' Assigned last; the lookups above use the parameter, not this field.
		_DocumentLibrary = documentLibrary
	End Sub

	Public ReadOnly Property DocumentCreationItem As DocumentCreationItem
		Get
			Return _DocumentCreationItem
		End Get
	End Property
	Private _DocumentCreationItem As DocumentCreationItem = Nothing

	Public ReadOnly Property DocumentLibrary As DocumentLibrary
		Get
			Return _DocumentLibrary
		End Get
	End Property
	Private _DocumentLibrary As DocumentLibrary = Nothing

	Public ReadOnly Property FileSize As Long
		Get
			Return _FileSize
		End Get
	End Property
	Private _FileSize As Long

	Public ReadOnly Property UniqueId As Guid
		Get
			Return _uniqueId
		End Get
	End Property
	Private _uniqueId As Guid

	Public ReadOnly Property ContentVersion As String
		Get
			Return _contentVersion
		End Get
	End Property
	Private _contentVersion As String = Nothing

	Public ReadOnly Property DocConcurrencyNumber As String
		Get
			Return _docConcurrencyNumber
		End Get
	End Property
	Private _docConcurrencyNumber As String

	Public ReadOnly Property Url As String
		Get
			Return _url
		End Get
	End Property
	Private _url As String = Nothing

	<MIVETIARequired("Dokumentenname"), MIVETIAStringLength(100, "Dokumentenname")>
	Public Property Name As String Implements IDocumentItem.Name
		Get
			Return _name
		End Get
		Set(value As String)
			' The comparison uses the raw incoming value, but the stored name is the sanitized
			' one. The extension and base name are split again from that sanitized name, so all
			' three stay consistent.
			If Not String.Equals(_name, value) Then
				_name = FileNameHelper.GetValidFileName(value)
				_fileNameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(_name)
				_fileExtension = System.IO.Path.GetExtension(_name)
				RaisePropertyChangedName()
			End If
		End Set
	End Property
	Private _name As String = Nothing

	<MIVETIARequired("Dokumentenname")>
	Public Property FileNameWithoutExtension As String
		Get
			Return _fileNameWithoutExtension
		End Get
		Set(value As String)
			If Not String.Equals(_fileNameWithoutExtension, value) Then
				_fileNameWithoutExtension = FileNameHelper.GetValidFileName(value)
				' The stored extension is reattached, so this setter can never change the
				' extension. Renaming "a.pdf" to base name "b" gives "b.pdf".
				_name = $"{_fileNameWithoutExtension}{_fileExtension}"
				RaisePropertyChangedName()
			End If
		End Set
	End Property
	Private _fileNameWithoutExtension As String = Nothing

	Public ReadOnly Property FileExtension As String
		Get
			Return _fileExtension
		End Get
	End Property
	Private _fileExtension As String = Nothing

	Public ReadOnly Property FileSizeDisplay As String Implements IDocumentItem.FileSizeDisplay
		Get
			' Divides by 1024 until the rounded value drops below 1, stopping at TB. For 600
			' bytes, Round(0.586) is 1, so the result is "1 KB". For 512 bytes, Round(0.5) rounds
			' to even, giving 0, so it stays "512 Bytes".
			Dim units As String() = {"Bytes", "KB", "MB", "GB", "TB"}
			Dim len As Decimal = Convert.ToDecimal(FileSize)
			Dim order As Integer = 0
			While Math.Round(len / 1024) >= 1
				len /= 1024
				order += 1
				If order >= units.Length - 1 Then
					Exit While
				End If
			End While
			Return $"{len.ToString("N0")} {units(order)}"
		End Get
	End Property


	Public Property DocumentDate As Date? Implements IDocumentItem.DocumentDate
		Get
			Return GetValue(Of Date?)("DokumentenDatum")
		End Get
		Set(value As Date?)
			If SetValue("DokumentenDatum", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property ReminderDate As Date? Implements IDocumentItem.ReminderDate
		Get
			Return GetValue(Of Date?)("WiedervorlageDatum")
		End Get
		Set(value As Date?)
			If SetValue("WiedervorlageDatum", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property State As String Implements IDocumentItem.State
		Get
			Return GetValue(Of String)("Status")
		End Get
		Set(value As String)
			If SetValue("Status", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property Priority As String Implements IDocumentItem.Priority
		Get
			Return GetValue(Of String)("Priorität")
		End Get
		Set(value As String)
			If SetValue("Priorität", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	<MIVETIAStringLength(255, "Notizen")>
	Public Property Comment As String Implements IDocumentItem.Comment
		Get
			Return GetValue(Of String)("Notizen")
		End Get
		Set(value As String)
			If SetValue("Notizen", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public ReadOnly Property AssignedTo As String Implements IDocumentItem.AssignedTo
		Get
			' Shows the display name held in the user field, or Nothing when no one is assigned.
			Return GetValue(Of FieldUserValue)("Zuständig")?.LookupValue
		End Get
	End Property

	Public Property AssignedToUserItem As UserItemBase Implements IDocumentItem.AssignedToUserItem
		Get
			Dim fuv = GetValue(Of FieldUserValue)("Zuständig")
			If fuv Is Nothing Then Return Nothing
			' Matches library users by exact display name. When none matches, a temporary UserItem
			' with an empty Guid is built from the field's name and email, so callers still get an
			' object.
			Dim result = (From u In Me.DocumentLibrary.UserCollection
									  Where u.DisplayName.Equals(fuv.LookupValue)).
						FirstOrDefault
			If result Is Nothing Then
				result = New UserItem(Guid.Empty, fuv.LookupValue, fuv.Email, Nothing)
			End If
			Return result
		End Get
		Set(value As UserItemBase)
			Dim u As FieldUserValue = Nothing
			If Not value Is Nothing Then
				' Only the display name is written; the server resolves it to a user.
				u = FieldUserValue.FromUser(value.DisplayName)
			End If
			If SetValue("Zuständig", u) Then
				OnPropertyChanged()
				' AssignedTo is derived from the same field, so its binding has to be notified as
				' well.
				OnPropertyChanged(NameOf(AssignedTo))
			End If
		End Set
	End Property

	Public ReadOnly Property Belegart As String Implements IDocumentItem.Belegart
		Get
			Return BelegartReferenceValue?.Value
		End Get
	End Property

	Public Property BelegartReferenceValue As ReferenceValue Implements IDocumentItem.BelegartReferenceValue
		Get
			Return GetValue(Of ReferenceValue)("Belegart")
		End Get
		Set(value As ReferenceValue)
			If SetValue("Belegart", value) Then
				OnPropertyChanged()
				' Belegart is derived from this reference, so both change notifications are
				' raised.
				OnPropertyChanged(NameOf(Belegart))
			End If
		End Set
	End Property

	Public ReadOnly Property Belegkreis As String Implements IDocumentItem.Belegkreis
		Get
			Return BelegkreisReferenceValue?.Value
		End Get
	End Property

	Public Property BelegkreisReferenceValue As ReferenceValue Implements IDocumentItem.BelegkreisReferenceValue
		Get
			Return GetValue(Of ReferenceValue)("Belegkreis")
		End Get
		Set(value As ReferenceValue)
			If SetValue("Belegkreis", value) Then
				OnPropertyChanged()
				' Belegkreis is read from this reference, so it is notified as well.
				OnPropertyChanged(NameOf(Belegkreis))
			End If
		End Set
	End Property

	Public ReadOnly Property RWAnzeigeInMonatJahr As String Implements IDocumentItem.RWAnzeigeInMonatJahr
		Get
			' RWAnzeigeJahr (field RWAnzeigenImMonat) is used as the month number 1 to 12, and
			' RWAnzeigeMonat (field RWAnzeigenImJahr) as a year above 1900. For example, 3 and
			' 2024 give "März 2024". Any other combination gives an empty string.
			If RWAnzeigeJahr.HasValue AndAlso RWAnzeigeMonat.HasValue AndAlso (RWAnzeigeJahr >= 1) AndAlso (RWAnzeigeJahr <= 12) AndAlso (RWAnzeigeMonat > 1900) Then
				Return $"{_cultureInfoAT.DateTimeFormat.GetMonthName(RWAnzeigeJahr)} {RWAnzeigeMonat}"
			End If
			Return String.Empty
		End Get
	End Property

	Friend Property RWAnzeigeJahr As Integer? Implements IDocumentItem.RWAnzeigeJahr
		Get
			Return GetValue(Of Integer?)("RWAnzeigenImMonat")
		End Get
		Set(value As Integer?)
			If SetValue("RWAnzeigenImMonat", value) Then
				' These notifications name the other property and the combined text, not this one.
				OnPropertyChanged(NameOf(RWAnzeigeMonat))
				OnPropertyChanged(NameOf(RWAnzeigeInMonatJahr))
			End If
		End Set
	End Property

	Friend Property RWAnzeigeMonat As Integer? Implements IDocumentItem.RWAnzeigeMonat
		Get
			Return GetValue(Of Integer?)("RWAnzeigenImJahr")
		End Get
		Set(value As Integer?)
			If SetValue("RWAnzeigenImJahr", value) Then
				OnPropertyChanged(NameOf(RWAnzeigeJahr))
				OnPropertyChanged(NameOf(RWAnzeigeInMonatJahr))
			End If
		End Set
	End Property

	Public Property RWErledigt As Boolean? Implements IDocumentItem.RWErledigt
		Get
			Return GetValue(Of Boolean?)("RWErledigt")
		End Get
		Set(value As Boolean?)
			If SetValue("RWErledigt", value) Then
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public ReadOnly Property KontaktReferenceValues As ReferenceValues Implements IDocumentItem.KontaktReferenceValues
		Get
			' Creates and stores an empty collection on first access, so callers that Add to the
			' returned instance change the item's field value.
			Dim ref = GetValue(Of ReferenceValues)("Kontakt")
			If ref Is Nothing Then
				ref = New ReferenceValues
				SetValue("Kontakt", ref)
			End If
			Return ref
		End Get
	End Property

	Public ReadOnly Property ProduktReferenceValues As ReferenceValues Implements IDocumentItem.ProduktReferenceValues
		Get
			Dim ref = GetValue(Of ReferenceValues)("Produkt")
			If ref Is Nothing Then
				ref = New ReferenceValues
				SetValue("Produkt", ref)
			End If
			Return ref
		End Get
	End Property

	Public ReadOnly Property BelegReferenceValues As ReferenceValues Implements IDocumentItem.BelegReferenceValues
		Get
			Dim ref = GetValue(Of ReferenceValues)("Beleg")
			If ref Is Nothing Then
				ref = New ReferenceValues
				SetValue("Beleg", ref)
			End If
			Return ref
		End Get
	End Property

	Public ReadOnly Property BelegeBuchungsMonatJahr As String Implements IDocumentItem.BelegeBuchungsMonatJahr
		Get
			Dim ref = GetValue(Of ReferenceValues)("BelegBuchungsJahrMonat")
			If Not ref Is Nothing AndAlso ref.Count > 0 Then
				Dim result As New List(Of String)
				For Each v As ReferenceValue In ref
					If v.Value.Length = 6 Then
						Dim year As Integer = 0
						Dim month As Integer = 0
						' Expects "yyyyMM" text. For example, "202403" becomes "03/2024". Values
						' of another length, non-numeric values, months outside 1 to 12 and years
						' before 1900 are skipped.
						If Integer.TryParse(v.Value.Substring(0, 4), year) And Integer.TryParse(v.Value.Substring(4, 2), month) Then
							If month >= 1 And month <= 12 And year >= 1900 Then
								Dim displayText = $"{month:00}/{year}"
								' Several references in the same month appear only once in the
								' joined text.
								If Not result.Contains(displayText) Then result.Add(displayText)
							End If
						End If
					End If
				Next
				If result.Count > 0 Then
					Return String.Join("; ", result)
				Else
					Return Nothing
				End If
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public ReadOnly Property BelegeBelegkreis As String Implements IDocumentItem.BelegeBelegkreis
		Get
			Dim ref = GetValue(Of ReferenceValues)("BelegWorxxBelegkreisId")
			If Not ref Is Nothing AndAlso ref.Count > 0 Then
				Dim result As New List(Of String)
				For Each v As ReferenceValue In ref
					Dim val As Integer = 0
					If Integer.TryParse(v.Value, val) Then
						' SingleOrDefault throws if more than one Belegkreis item shares a RefId.
						' If none matches, the value is skipped.
						Dim item = (From i In DocumentLibrary.BelegkreisItems
									 Where i.RefId = val).
									SingleOrDefault
						If Not item Is Nothing Then
							' Shows the item's short code, not its id. Repeated codes are listed
							' once.
							Dim text = item.GetValue(Of String)("Kürzel")
							If Not result.Contains(text) Then
								result.Add(text)
							End If
						End If
					End If
				Next
				If result.Count > 0 Then
					Return String.Join("; ", result)
				Else
					Return Nothing
				End If
			Else
				Return Nothing
			End If
		End Get
	End Property

	<MIVETIARequired("Container"), NavigationProperty>
	Public Property FolderItem As FolderItem
		Get
			Return _folderItem
		End Get
		Set(value As FolderItem)
			SetProperty(_folderItem, value)
		End Set
	End Property
	Private _folderItem As FolderItem = Nothing

	Public ReadOnly Property HitHighlightedSummary As String Implements IDocumentItem.HitHighlightedSummary
		Get
			Return _hitHighlightedSummary
		End Get
	End Property
	Friend Sub SetHitHighlightedSummary(value As String)
		' Turns search hit tags into Bold markup and the ellipsis tag into " ... ", so the summary
		' can be shown as formatted text.
		Dim v = value.Replace("<c0>", "<Bold>").Replace("</c0>", "</Bold>").Replace("<ddd/>", " ... ")
		SetProperty(_hitHighlightedSummary, v, NameOf(HitHighlightedSummary))
	End Sub
	Private _hitHighlightedSummary As String = Nothing

	Public ReadOnly Property Keywords As String Implements IDocumentItem.Keywords
		Get
			Return String.Join("; ", (From k In KeywordItems Select k.Name))
		End Get
	End Property

	''' <summary>
	''' Private, writable store behind KeywordItems. Changes should go through AddKeyword and
	''' RemoveKeyword so that Keywords raises change notifications.
	''' </summary>
	Private ReadOnly Property KeywordItemCollection As ObjectList(Of KeywordItem)
		Get
			Return _KeywordItemCollection
		End Get
	End Property
	Private ReadOnly _KeywordItemCollection As New ObjectList(Of KeywordItem)

	Public ReadOnly Property KeywordItems As ReadOnlyObservableCollection(Of KeywordItem)
		Get
			Return _KeywordItems
		End Get
	End Property
	''' <summary>
	''' Read-only view over the same collection, so it reflects every add and remove.
	''' </summary>
	Private ReadOnly _KeywordItems As New ReadOnlyObservableCollection(Of KeywordItem)(KeywordItemCollection)

	<Undoable>
	Public Property IsUnread As Boolean? Implements IDocumentItem.IsUnread
		Get
			Return _isUnread
		End Get
		Set(value As Boolean?)
			SetProperty(_isUnread, value)
		End Set
	End Property
	Private _isUnread As Boolean? = Nothing

	Public Sub AddKontakt(kontaktListItem As CustomListItem)
		' Skips a contact whose list item Id is already referenced, so adding it twice has no
		' effect.
		If (From k In KontaktReferenceValues
				Where k.InternalId = kontaktListItem.Id).Count = 0 Then
			KontaktReferenceValues.Add(DocumentLibrary.LibraryDefinition.GetFieldDefinitionKontakt, kontaktListItem)
		End If
	End Sub

	Public Sub AddProdukt(produktListItem As CustomListItem)
		If (From k In ProduktReferenceValues
				Where k.InternalId = produktListItem.Id).Count = 0 Then
			ProduktReferenceValues.Add(DocumentLibrary.LibraryDefinition.GetFieldDefinitionProdukt, produktListItem)
		End If
	End Sub

	Public Sub AddBeleg(belegListItem As CustomListItem)
		If (From k In BelegReferenceValues
				Where k.InternalId = belegListItem.Id).Count = 0 Then
			BelegReferenceValues.Add(DocumentLibrary.LibraryDefinition.GetFieldDefinitionByTitle("Beleg"), belegListItem)
		End If
	End Sub

	Public Sub AddKeyword(item As KeywordItem)
		' Keywords are unique by TermGuid, not by object identity.
		If (From k In KeywordItems
				Where k.TermGuid.Equals(item.TermGuid)).Count = 0 Then
			KeywordItemCollection.Add(item)
			OnPropertyChanged(NameOf(Keywords))
		End If
	End Sub

	Public Sub RemoveKeyword(item As KeywordItem)
		' Removal uses the collection's own equality, unlike the TermGuid check in AddKeyword.
		If KeywordItems.Contains(item) Then
			KeywordItemCollection.Remove(item)
			OnPropertyChanged(NameOf(Keywords))
		End If
	End Sub

	''' <summary>
	''' Set on the target only while CopyProperties runs.
	''' </summary>
	Friend Property CopyPropertiesIsRunning As Boolean = False

	Public Shared Sub CopyProperties(source As DocumentItem, target As DocumentItem, includeDocumentDate As Boolean)
		Try
			' The Finally block clears the flag even if a setter throws partway through.
			target.CopyPropertiesIsRunning = True
			target.FolderItem = source.FolderItem
			target.State = source.State
			target.Priority = source.Priority
			target.AssignedToUserItem = source.AssignedToUserItem
			target.ReminderDate = source.ReminderDate
			target.RWAnzeigeJahr = source.RWAnzeigeJahr
			target.RWAnzeigeMonat = source.RWAnzeigeMonat
			target.RWErledigt = source.RWErledigt
			If Not source.BelegartReferenceValue Is Nothing Then
				' New ReferenceValue instances are created, so the target does not share reference
				' objects with the source.
				target.BelegartReferenceValue = New ReferenceValue(source.BelegartReferenceValue.InternalId,
																													 source.BelegartReferenceValue.Value)
			End If
			If Not source.BelegkreisReferenceValue Is Nothing Then
				target.BelegkreisReferenceValue = New ReferenceValue(source.BelegkreisReferenceValue.InternalId,
																														 source.BelegkreisReferenceValue.Value)
			End If
			' Contacts and products are appended to whatever the target already holds. Keywords go
			' through AddKeyword, which skips duplicate TermGuids.
			For Each k In source.KontaktReferenceValues
				target.KontaktReferenceValues.Add(New ReferenceValue(k.InternalId, k.Value))
			Next
			For Each p In source.ProduktReferenceValues
				target.ProduktReferenceValues.Add(New ReferenceValue(p.InternalId, p.Value))
			Next
			For Each k In source.KeywordItems
				target.AddKeyword(New KeywordItem(k.TermGuid, k.Name))
			Next
			If includeDocumentDate Then
				target.DocumentDate = source.DocumentDate
			End If
		Finally
			target.CopyPropertiesIsRunning = False
		End Try
	End Sub

	Public ReadOnly Property Icon As Byte()
		Get
			Return GetIcon()
		End Get
	End Property

	Private Function GetIcon() As Byte()
		SyncLock IconCacheLockObject
			' An item without an extension gets no icon and causes no server call.
			Dim extension As String = System.IO.Path.GetExtension(Name).ToLower
			If String.IsNullOrEmpty(extension) Then Return Nothing
			If IconCache.ContainsKey(extension) Then Return IconCache(extension)
			' Asks the server for the icon file name for this extension. The lock is held through
			' this query and the HTTP download, so other instances wait for it.
			Dim icon As ClientResult(Of String) =
				ListDefinition.Client.Context.Web.MapToIcon(extension, "", IconSize.Size16)
			ListDefinition.Client.Context.ExecuteQuery()
			Dim url As String = $"{ListDefinition.Client.Url}/_layouts/images/{icon.Value}"
			Using client As HttpClient = New HttpClient()
				Try
					Dim response = client.GetByteArrayAsync(url)
					' Blocks until the download finishes. Any error returns Nothing, and nothing
					' is cached for that extension.
					response.Wait()
					Dim result As Byte() = response.Result
					IconCache(extension) = result
					Return result
				Catch e As Exception
					Return Nothing
				End Try
			End Using
		End SyncLock
	End Function

	Public Function GetDocumentTempFileName() As String
		Return DocumentCache.GetDocumentTempFileName(Me)
	End Function

	Private Function GetServerRelativeUrl(fileName As String) As String
		If Not FolderItem Is Nothing Then
			' Builds the server-relative path inside the library root, adding the folder when one
			' is set. For example, folder "A" and "x.pdf" give "<root>/A/x.pdf".
			Return $"{DocumentLibrary.RootFolderServerRelativeUrl}/{FolderItem.Name}/{fileName}"
		Else
			Return $"{DocumentLibrary.RootFolderServerRelativeUrl}/{fileName}"
		End If
	End Function

	''' <summary>
	''' Needs DocumentCreationItem, so it applies only to items built with the creation constructor.
	''' The upload is added to the root folder's files, but its URL already includes the chosen
	''' folder.
	''' </summary>
	Friend Overrides Function CreateNewSPListItem() As ListItem
		Dim fci As FileCreationInformation = New FileCreationInformation With {
			.ContentStream = New MemoryStream(DocumentCreationItem.FileContent),
			.Overwrite = DocumentCreationItem.OverwriteIfExists,
			.Url = GetServerRelativeUrl(Name)
		}
		UploadFile = DocumentLibrary.SPList.RootFolder.Files.Add(fci)
		Return UploadFile.ListItemAllFields
	End Function

	Protected Overrides Sub UpdateSPListItemFieldValues()
		' Fills in the field's default choice before the base class writes field values, so the
		' default is saved with them.
		If String.IsNullOrEmpty(Priority) Then
			Dim fd As FieldDefinition = ListDefinition.GetFieldDefinitionByTitle("Priorität")
			If Not String.IsNullOrEmpty(fd.DefaultChoiceElement) Then
				Priority = fd.DefaultChoiceElement
			End If
		End If
		MyBase.UpdateSPListItemFieldValues()
		' Keywords are written after the base values, through the taxonomy helper, against the
		' library's keyword choices.
		KeywordManager.SetTaxonomyFieldValues(SPListItem, ListDefinition.Client, KeywordItems, DocumentLibrary.KeywordChoiceItems)
		If Not UploadFile Is Nothing Then
			ListDefinition.Client.Context.Load(UploadFile)
		End If
		' Id is still 0 only before a new item is first saved. The loaded values are read
		' afterwards by ExecuteUpdateAsync.
		If Id = 0 Then
			' Werte werden nach Erstellung nur gefüllt, wenn ein Dokument neu angelegt wird!
			ListDefinition.Client.Context.Load(SPListItem,
				Function(i As ListItem) i("ContentVersion"),
				Function(i As ListItem) i("DocConcurrencyNumber"),
				Function(i As ListItem) i("UniqueId"))
		End If
	End Sub

	Public Function NameOrFolderChanged() As Boolean
		Dim currentName As String
		If String.IsNullOrEmpty(Folder) Then
			currentName = SPListItem("FileLeafRef").ToString
		Else
			currentName = $"{Folder}/{SPListItem("FileLeafRef")}"
		End If
		Dim targetServerRelativeName As String
		If FolderItem Is Nothing Then
			targetServerRelativeName = Name
		Else
			targetServerRelativeName = $"{FolderItem.Name}/{Name}"
		End If
		' Compares the stored folder and file name with the intended ones, ignoring case. Folder
		' "A" with "x.pdf" matches folder "a" with "X.pdf", so a case-only rename does not count
		' as a change.
		Return Not currentName.Equals(targetServerRelativeName, StringComparison.CurrentCultureIgnoreCase)
	End Function

	Private Sub RaisePropertyChangedName()
		OnPropertyChanged(NameOf(Name))
		OnPropertyChanged(NameOf(FileNameWithoutExtension))
		OnPropertyChanged(NameOf(FileExtension))
	End Sub

	''' <summary>
	''' The keyword collection is not a plain property, so every undo action is forwarded to it.
	''' After undoing, Keywords is notified so its joined text refreshes.
	''' </summary>
	Private Sub DocumentItem_UndoOperationCalled(sender As Object, e As UndoOperationEventArgs) Handles Me.UndoOperationCalled
		Select Case e.Action
			Case UndoOperationEventArgs.UndoOperationAction.CreateUndoPoint
				KeywordItemCollection.CreateUndoPoint(e.UndoPoint)
			Case UndoOperationEventArgs.UndoOperationAction.UndoToPoint
				KeywordItemCollection.UndoToPoint(e.UndoPoint)
				OnPropertyChanged(NameOf(Keywords))
			Case UndoOperationEventArgs.UndoOperationAction.ClearUndoPoints
				KeywordItemCollection.ClearUndoPoints()
			Case UndoOperationEventArgs.UndoOperationAction.ClearUndoToPoint
				KeywordItemCollection.ClearUndoToPoint(e.UndoPoint)
			Case UndoOperationEventArgs.UndoOperationAction.RemoveChanges
				KeywordItemCollection.AddChangedValues(e.UndoPoint, e.ChangedValues, e.PropertyPath, NameOf(Keywords))
			Case UndoOperationEventArgs.UndoOperationAction.IsUndoPointAvailable
				e.IsUndoPointAvailable = KeywordItemCollection.IsUndoPointAvailable(e.UndoPoint)
		End Select
	End Sub

	Public Function GetEditor(dataProvider As EditorDataProvider) As DocumentItemEditor
		' Created once per item. A dataProvider passed on later calls is ignored.
		If _editor Is Nothing Then
			_editor = New DocumentItemEditor(Me, dataProvider)
		End If
		Return _editor
	End Function
	Private _editor As DocumentItemEditor = Nothing

	Public Function ToDocumentReadState() As DocumentReadState
		Dim dr As New DocumentReadState() With {
			.DocumentUniqueId = UniqueId,
			.ContentVersion = ContentVersion,
			.DocConcurrencyNumber = DocConcurrencyNumber
			}
		' An unknown read state is recorded as read.
		dr.IsUnread = If(IsUnread.HasValue, IsUnread.Value, False)
		Return dr
	End Function

	Public Async Function CopyToAsync(destination As Stream) As Task
		' Goes through GetBytesAsync, so the temp-file copy is used when present.
		Dim bytes = Await GetBytesAsync()
		Dim content = bytes.ToArray
		destination.Write(content, 0, content.Count)
	End Function

	Public Async Function DownloadAsync(path As String) As Task
		Using fs = IO.File.Create(path)
			Dim bytes = Await GetBytesAsync()
			Dim content = bytes.ToArray
			fs.Write(content, 0, content.Count)
		End Using
	End Function

	Public Async Function GetThumbnailAsync() As Task(Of IEnumerable(Of Byte))
		' A document that has not been uploaded yet has no server thumbnail, so Nothing is
		' returned.
		If Not DocumentCreationItem Is Nothing Then Return Nothing
		If ThumbnailBytes Is Nothing Then
			Dim baseUrl As String = ListDefinition.Client.ServerUrl
			' Removes the server URL prefix from Url so that the server-relative path is placed
			' into the thumbnail request.
			Dim requestUrl As String = $"{baseUrl}/_api/v2.0/sharePoint:{Url.Replace(baseUrl, String.Empty)}:/driveItem/thumbnails/0/large/content"
			Dim request = New HttpRequestMessage(HttpMethod.Get, requestUrl)
			Dim response = Await ListDefinition.Client.SendHttpRequestMessageAsync(request)
			' A failed request throws here before anything is cached, so a later call tries again.
			response.EnsureSuccessStatusCode()
			ThumbnailBytes = New List(Of Byte)
			With ThumbnailBytes
				.AddRange(Await response.Content.ReadAsByteArrayAsync)
			End With
		End If
		Return ThumbnailBytes
	End Function

	Public Async Function GetBytesAsync() As Task(Of IEnumerable(Of Byte))
		Await SemaphoreSlim.WaitAsync
		Try
			Dim path As String = GetDocumentTempFileName()
			' An existing temp file is returned as is, without checking the server for a newer
			' version.
			If IO.File.Exists(path) Then Return IO.File.ReadAllBytes(path)
			If Not DocumentCreationItem Is Nothing Then
				' A new document's bytes come from memory and are also written to the temp file,
				' so later calls read that file.
				Await FileHelper.WriteAllBytesAsync(path, DocumentCreationItem.FileContent)
				Return DocumentCreationItem.FileContent
			Else
				ListDefinition.Client.Context.Load(SPListItem, Function(i As ListItem) i.File)
				' The File has to be loaded before OpenBinaryStream can be called. The second
				' query is what fills the stream's Value.
				Await ListDefinition.Client.Context.ExecuteQueryAsync
				Dim OpenFileStream = SPListItem.File.OpenBinaryStream()
				Await ListDefinition.Client.Context.ExecuteQueryAsync
				Dim ms = New MemoryStream
				Using ms
					Await OpenFileStream.Value.CopyToAsync(ms)
					Dim bytes = ms.ToArray
					Await FileHelper.WriteAllBytesAsync(path, bytes)
					Return bytes
				End Using
			End If
		Finally
			' Released in Finally, so an exception cannot leave other callers waiting forever.
			SemaphoreSlim.Release()
		End Try
	End Function

	Public Async Function DownloadTempFileAsync() As Task
		Await GetBytesAsync()
	End Function

	Public Async Function FileExistsAsync() As Task(Of Boolean)
		Return Await FileExistsAsync(Name)
	End Function
	Private Async Function FileExistsAsync(fileName As String) As Task(Of Boolean)
		' Checks the path inside the current folder, using the same server-relative path the
		' upload would use.
		Dim file = ListDefinition.Client.Context.Web.GetFileByUrl(GetServerRelativeUrl(fileName))
		ListDefinition.Client.Context.Load(file, Function(f) f.Exists)
		Await ListDefinition.Client.Context.ExecuteQueryAsync
		Return file.Exists
	End Function

	Public Async Function GetNextUniqueName() As Task(Of String)
		If Not Await FileExistsAsync Then
			Return Name
		Else
			Dim ext As String = IO.Path.GetExtension(Name)
			Dim fileName As String = IO.Path.GetFileNameWithoutExtension(Name)
			Dim val = 2
			Dim newName As String
			' Tries numbered names until one is free. For example, if "Report.pdf" exists, it
			' tries "Report (2).pdf", then "Report (3).pdf", and so on, with one server query
			' each.
			Do
				newName = $"{fileName} ({val}){ext}"
				Dim exists = Await FileExistsAsync(newName)
				If Not exists Then Return newName
				val += 1
			Loop
		End If
	End Function

	Public Overrides Async Function ExecuteUpdateAsync() As Task
		' Captured before the base update, because the base update gives the item a real Id.
		Dim newItem As Boolean = Id = 0
		' Only stored documents can be moved. A new upload already goes to its target path through
		' CreateNewSPListItem.
		If (DocumentCreationItem Is Nothing) AndAlso NameOrFolderChanged() Then
			Await ExecuteMoveOrRenameAsync()
		End If

		Await MyBase.ExecuteUpdateAsync
		If newItem Then
			' Reads the values that UpdateSPListItemFieldValues asked to load for a new item, so
			' GetChangeStateAsync has a baseline to compare against.
			SetProperty(_contentVersion, SPListItem("ContentVersion").ToString, NameOf(ContentVersion))
			SetProperty(_docConcurrencyNumber, SPListItem("DocConcurrencyNumber").ToString, NameOf(DocConcurrencyNumber))
			Dim newUniqueId As Guid
			If Guid.TryParse(SPListItem("UniqueId").ToString, newUniqueId) Then
				SetProperty(_uniqueId, newUniqueId, NameOf(UniqueId))
			End If
		End If
	End Function

	Private Async Function ExecuteMoveOrRenameAsync() As Task
		Dim targetServerRelativeName = GetServerRelativeUrl(Name)
		ListDefinition.Client.Context.Load(SPListItem, Function(i As ListItem) i.File)
		' MoveOperations.None does not overwrite an existing file at the target path.
		SPListItem.File.MoveTo(targetServerRelativeName, MoveOperations.None)
		Await ListDefinition.Client.Context.ExecuteQueryAsync
		SetProperty(_url, $"{ListDefinition.Client.ServerUrl}{targetServerRelativeName}", NameOf(Url))
		' Updates Folder to match the new location, so NameOrFolderChanged reports no change
		' afterwards.
		SetFolder(If(FolderItem?.Name, String.Empty))
	End Function

	Public Async Function GetChangeStateAsync() As Task(Of DocumentItemChangeState)
		' Fetches the item fresh by Id, so the comparison is against the server's current version
		' stamps.
		Dim i = SPListItem.ParentList.GetItemById(Id)
		ListDefinition.Client.Context.Load(i,
			Function(item As ListItem) item("ContentVersion"),
			Function(item As ListItem) item("DocConcurrencyNumber"))
		Try
			Await ListDefinition.Client.Context.ExecuteQueryAsync
			' A different concurrency number or content version means the item changed on the
			' server since it was loaded.
			If Not DocConcurrencyNumber.Equals(i("DocConcurrencyNumber").ToString) OrElse
				Not ContentVersion.Equals(i("ContentVersion").ToString) Then
				Return DocumentItemChangeState.Modified
			End If
		Catch e As ServerException
			' An SPException from the server here is taken to mean the item no longer exists. Any
			' other server error is rethrown.
			If e.ServerErrorTypeName.Equals("Microsoft.SharePoint.SPException", StringComparison.InvariantCultureIgnoreCase) Then
				Return DocumentItemChangeState.Deleted
			Else
				Throw
			End If
		End Try
		Return DocumentItemChangeState.Unchanged
	End Function
End Class
End Namespace

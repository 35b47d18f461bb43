Imports System.Collections.Generic
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Management

''' <summary>
''' None is the zero default value.
''' </summary>
Public Enum WebApiEnvironment
	None
	Production
	Test
	Local
End Enum

''' <summary>
''' Every member returns a Task except SetCurrentSettings.
''' </summary>
Public Interface IWebApiClient

	''' <summary>
	'''  Informationen zum Lizenzschlüssel bestimmen.
	''' </summary>
	Function GetLicenseInfoAsync(ByVal licenseKey As String) As Task(Of LicenseInfo)

	''' <summary>
	'''  Nutzerdaten bestimmen (UserPrincipalNames).
	''' </summary>
	Function GetUsersAsync(ByVal licenseKey As String) As Task(Of IEnumerable(Of String))

	''' <summary>
	'''  Infos zu Benutzer bestimmen.
	''' </summary>
	Function GetUserInfosAsync() As Task(Of IEnumerable(Of UserInfo))

	''' <summary>
	'''  Nutzerdaten (UserPrincipalNames) speichern.
	''' </summary>
	Function StoreUsersAsync(ByVal licenseKey As String, ByVal users As IEnumerable(Of String)) As Task

	''' <summary>
	'''  Eine bestehende Verbindung aufheben.
	''' </summary>
	Function UnregisterConnectionAsync(ByVal siteUrl As String, ByVal licenseKey As String) As Task

	''' <summary>
	'''  Die Funktion testet (ob Legacy-)Daten verfügbar sind.
	''' </summary>
	Function ApplicationConnectionTestAsync() As Task

	''' <summary>
	'''  Prüfen, ob Connection U.a. Lizensierung für Connection verfügbar ist.
	''' </summary>
	''' <returns>Returns true, falls Lizensierung verfügbar ist und Connection hergestellt werden kann.</returns>
	Function CheckConnectionAvailabilityAsync(ByVal siteUrl As String, ByVal licenseKey As String) As Task(Of Boolean)

	''' <summary>
	'''  Meldet den Listen-Connector beim System an und erlaubt die Nutzung der Anwendung.
	''' </summary>
	Function RegisterConnectionAsync(ByVal siteUrl As String, ByVal licenseKey As String) As Task

	Function SiteSetupAsync(ByVal data As SiteSetup) As Task(Of SiteSetupResult)

	''' <summary>
	'''  Pürft ob der listenserver-Stand kompatibel zu dieser Version ist.
	''' </summary>
	Function CheckSiteUpgradeAsync() As Task(Of SiteUpgradeResult)

	''' <summary>
	'''  Den Lizenzschlüssel für den Document-Viewer holen.
	''' </summary>
	Function GetKeyDocumentViewerAsync() As Task(Of String)

	''' <summary>
	'''  Document-Libries bestimmen
	''' </summary>
	Function GetDocumentLibraryNamesAsync() As Task(Of IEnumerable(Of String))

	''' <summary>
	'''  Root-folder-namen der Document-Libraries bestimmen
	''' </summary>
	Function GetDocumentLibraryRootFolderNamesAsync() As Task(Of IEnumerable(Of String))

	''' <summary>
	''' StoreUserGroups takes only the group Guids, not UserGroupInfo objects.
	''' </summary>
	Function GetUserGroupInfos(ByVal onlySelectedGroups As Boolean) As Task(Of IEnumerable(Of UserGroupInfo))

	Function StoreUserGroups(ByVal groups As IEnumerable(Of Guid)) As Task

	''' <summary>
	''' The only synchronous member, so there is nothing to await.
	''' </summary>
	Sub SetCurrentSettings(ByVal settings As ConfigurationSettings)

	ReadOnly Property CurrentSettings As ConfigurationSettings

	Function GetKeywords() As Task(Of IEnumerable(Of Keyword))

	Function StoreKeywords(ByVal data As StoreKeywordsRequestData) As Task

	''' <summary>
	''' Fetches a stored document by its unique id. ConvertDocumentContent takes raw bytes from
	''' the caller instead. Both name the source by its file name extension.
	''' </summary>
	Function GetDocumentContent(ByVal fileNameExtension As String, ByVal documentUniqueId As Guid, ByVal targetFormat As String) As Task(Of Byte())

	Function ConvertDocumentContent(ByVal fileNameExtension As String, ByVal content As Byte(), ByVal targetFormat As String) As Task(Of Byte())

	''' <summary>
	''' Lets a caller test a source and target format pair before asking for a conversion.
	''' </summary>
	Function GetDocumentConversionAvailable(ByVal sourceFormat As String, ByVal targetFormat As String) As Task(Of Boolean)

	Function GetUserMemberOf(ByVal userId As Guid) As Task(Of IEnumerable(Of Guid))

	''' <summary>
	''' Each Integer key maps to a Boolean.
	''' </summary>
	Function GetUserPermissionsAsync(ByVal userName As String) As Task(Of Dictionary(Of Integer, Boolean))

	Function GetDocumentReadStatesAsync(ByVal userId As Guid) As Task(Of IEnumerable(Of DocumentReadState))

	Function StoreDocumentReadStatesAsync(ByVal userId As Guid, ByVal documentStates As IEnumerable(Of DocumentReadState)) As Task

	''' <summary>
	''' Sets one isUnread value for every id given. StoreDocumentReadStatesAsync carries a
	''' separate state for each document.
	''' </summary>
	Function UpdateDocumentReadStatesAsync(ByVal userId As Guid, ByVal isUnread As Boolean, ByVal documentUniqueIds As IEnumerable(Of Guid)) As Task

	Function RemoveDocumentReadStatesAsync(ByVal userId As Guid, ByVal documentUniqueIds As IEnumerable(Of Guid)) As Task

	Function ProgramDataExistsAsync() As Task(Of Boolean)

	''' <summary>
	''' Returns only a count and does not load the items as GetSyncLogItemsAsync does.
	''' </summary>
	Function GetCountSyncLogItemsAsync() As Task(Of Integer)

	Function GetSyncLogItemsAsync() As Task(Of IEnumerable(Of SyncLogItem))

	''' <summary>
	''' Applies one state to the log items whose ids lie between idFrom and idTo.
	''' </summary>
	Function UpdateSyncLogItemsStateAsync(ByVal idFrom As Integer, ByVal idTo As Integer, ByVal state As Integer) As Task

End Interface

' Keeps one process-wide cached copy of each kind of lookup data: authentication result, user and
' group infos, keywords, status and priority choices, folders, Belegkreis and Belegart items,
' per-user folder permissions and site upgrade info. Each entry is stored with the settings it was
' loaded under. A fetch returns it only while those settings still match the caller's settings,
' and otherwise reloads it and replaces it. The getters check the cache inside SyncLock, release
' the lock, await the remote load, then lock again to store the result. All slots share one lock
' object, and Reset or the per-kind Reset methods drop entries so the next call reloads them.
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.List.Beleg
Imports MIVETIA.MaxxClient.Document.Query
Imports MIVETIA.MaxxClient.DataContracts
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Microsoft.SharePoint.Client

Namespace Caching
    Public NotInheritable Class Cache
        ''' <summary>
        ''' The private constructor blocks instances, so callers go through the shared members and
        ''' the single shared set of cache slots.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clears every slot in one locked block, so no reader sees a mix of old and cleared
        ''' entries; each following getter then reloads from its source.
        ''' </summary>
        Public Shared Sub Reset()
            SyncLock SyncLockObject
                AuthenticationCacheData = Nothing
                UserInfoCacheData = Nothing
                UserGroupInfoCacheData = Nothing
                KeywordsCacheData = Nothing
                StateChoicesCacheData = Nothing
                PriorityChoicesCacheData = Nothing
                FolderItemsCacheData = Nothing
                BelegkreisItemsCacheData = Nothing
                BelegartItemsCacheData = Nothing
                UserPermissionCacheData = Nothing
                SiteUpgradeCacheData = Nothing
            End SyncLock
        End Sub


#Region "Cache Implementierung"

        ''' <summary>
        ''' Holds folder permissions per user name as a map from folder id to a flag, so the cache
        ''' can tell a stored False apart from a folder that was never loaded.
        ''' </summary>
        Private Class UserPermissionsData
            Private ReadOnly _data As Dictionary(Of String, Dictionary(Of Integer, Boolean))

            Public Sub New()
                _data = New Dictionary(Of String, Dictionary(Of Integer, Boolean))
            End Sub

            ''' <summary>
            ''' Reports whether a flag is stored at all, whatever its value. For example, with user
            ''' "a" mapped to {5: True, 7: False}, folder 7 gives True here while folder 9 gives
            ''' False, and only folder 9 makes the caller refetch.
            ''' </summary>
            Friend Function ContainsPermission(userName As String, folderId As Integer) As Boolean
                If _data.ContainsKey(userName) Then
                    Return _data(userName).ContainsKey(folderId)
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Returns False both for a stored False and for an unknown user or folder, so callers
            ''' pair it with ContainsPermission to tell the two apart.
            ''' </summary>
            Friend Function GetPermission(userName As String, folderId As Integer) As Boolean
                If _data.ContainsKey(userName) AndAlso _data(userName).ContainsKey(folderId) Then
                    Return _data(userName).Item(folderId)
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Replaces the user's whole map rather than merging, so folders missing from the new
            ''' map are forgotten for that user.
            ''' </summary>
            Friend Sub AddPermissions(userName As String, permissions As Dictionary(Of Integer, Boolean))
                _data(userName) = permissions
            End Sub
        End Class

        ''' <summary>
        ''' Wraps cached data together with the settings it was loaded under. Properties that the
        ''' chosen constructor does not assign stay Nothing, so an entry must be compared with the
        ''' SettingsEquals overload that matches the constructor that built it.
        ''' </summary>
        Private Class CacheData(Of T)
            Private ReadOnly Property SiteUrl As String
            Private ReadOnly Property TenantName As String
            Private ReadOnly Property ClientId As String
            Private ReadOnly Property RedirectUri As Uri
            Private ReadOnly Property ListTitle As String
            Public ReadOnly Property Data As T

            ''' <summary>
            ''' Keys the entry by SharePoint URL, tenant name and application id from the web API
            ''' client's settings; RedirectUri and ListTitle stay Nothing.
            ''' </summary>
            Public Sub New(settings As Management.ConfigurationSettings, data As T)
                Me.SiteUrl = settings.SharePointURL
                Me.TenantName = settings.TenantName
                Me.ClientId = settings.ApplicationID
                Me.Data = data
            End Sub
            ''' <summary>
            ''' Authentication key: all four connection values, with ListTitle left Nothing.
            ''' </summary>
            Public Sub New(siteUrl As String, tenantName As String, clientId As String, redirectUri As System.Uri, data As T)
                Me.SiteUrl = siteUrl
                Me.TenantName = tenantName
                Me.ClientId = clientId
                Me.RedirectUri = redirectUri
                Me.Data = data
            End Sub
            ''' <summary>
            ''' List-based key: site URL plus list title, used for data read from a document
            ''' library.
            ''' </summary>
            Public Sub New(siteUrl As String, listTitle As String, data As T)
                Me.SiteUrl = siteUrl
                Me.ListTitle = listTitle
                Me.Data = data
            End Sub

            ''' <summary>
            ''' Uses String.Equals on each value, so the comparison is ordinal and case-sensitive,
            ''' and all three values must match.
            ''' </summary>
            Public Function SettingsEquals(compareSettings As Management.ConfigurationSettings) As Boolean
                Return Me.SiteUrl.Equals(compareSettings.SharePointURL) AndAlso Me.TenantName.Equals(compareSettings.TenantName) AndAlso Me.ClientId.Equals(compareSettings.ApplicationID)
            End Function
            ''' <summary>
            ''' Compares redirect URIs by AbsoluteUri text rather than by Uri instance, so two
            ''' separately built Uri objects for the same address still match.
            ''' </summary>
            Public Function SettingsEquals(siteUrl As String, tenantName As String, clientId As String, redirectUri As System.Uri) As Boolean
                Return Me.SiteUrl.Equals(siteUrl) AndAlso Me.TenantName.Equals(tenantName) AndAlso Me.ClientId.Equals(clientId) AndAlso Me.RedirectUri.AbsoluteUri.Equals(redirectUri.AbsoluteUri)
            End Function
            ''' <summary>
            ''' An entry cached for one library is reused for another library only when both the
            ''' site URL and the list title are equal.
            ''' </summary>
            Public Function SettingsEquals(siteUrl As String, listTitle As String) As Boolean
                Return Me.SiteUrl.Equals(siteUrl) AndAlso Me.ListTitle.Equals(listTitle)
            End Function
        End Class

        ''' <summary>
        ''' The single lock shared by all slots, so a fetch of one kind briefly blocks reads of all
        ''' the others.
        ''' </summary>
        Private Shared ReadOnly Property SyncLockObject As New Object


#End Region

#Region "Authentifizierung"

        Private Shared Property AuthenticationCacheData As CacheData(Of AuthenticationResult) = Nothing
        ''' <summary>
        ''' Never loads anything itself: it returns the stored result only when all four values
        ''' match, and Nothing on any miss, leaving the caller to authenticate and call
        ''' AddAuthentication.
        ''' </summary>
        Public Shared Function GetAuthentication(siteUrl As String, tenantName As String, clientId As String, redirectUri As System.Uri) As AuthenticationResult
            SyncLock SyncLockObject
                If Not AuthenticationCacheData Is Nothing AndAlso AuthenticationCacheData.SettingsEquals(siteUrl, tenantName, clientId, redirectUri) Then Return AuthenticationCacheData.Data
            End SyncLock
            Return Nothing
        End Function
        ''' <summary>
        ''' Overwrites the single authentication slot, so only the most recent set of connection
        ''' values stays cached.
        ''' </summary>
        Public Shared Sub AddAuthentication(data As AuthenticationResult, siteUrl As String, tenantName As String, clientId As String, redirectUri As System.Uri)
            SyncLock SyncLockObject
                AuthenticationCacheData = New CacheData(Of AuthenticationResult)(siteUrl, tenantName, clientId, redirectUri, data)
            End SyncLock
        End Sub

#End Region

#Region "UserInfo"

        Private Shared Property UserInfoCacheData As CacheData(Of IEnumerable(Of DataContracts.UserInfo)) = Nothing
        ''' <summary>
        ''' A lock cannot stay held across Await, so the check and the store run in separate locked
        ''' blocks. Two callers that miss at the same time both fetch, and the later store wins.
        ''' </summary>
        Public Shared Async Function GetUserInfosAsync(webApiClient As IWebApiClient) As Task(Of IEnumerable(Of DataContracts.UserInfo))
            SyncLock SyncLockObject
                If Not UserInfoCacheData Is Nothing AndAlso UserInfoCacheData.SettingsEquals(webApiClient.CurrentSettings) Then Return UserInfoCacheData.Data
            End SyncLock

            Dim newUserInfoData = Await webApiClient.GetUserInfosAsync()
            SyncLock SyncLockObject
                UserInfoCacheData = New CacheData(Of IEnumerable(Of DataContracts.UserInfo))(webApiClient.CurrentSettings, newUserInfoData)
                Return newUserInfoData
            End SyncLock
        End Function
        Public Shared Sub ResetUserInfo()
            SyncLock SyncLockObject
                UserInfoCacheData = Nothing
            End SyncLock
        End Sub

        Private Shared Property UserGroupInfoCacheData As CacheData(Of IEnumerable(Of UserGroupInfo)) = Nothing
        ''' <summary>
        ''' Same check, fetch and store pattern as the user infos, with its own slot keyed by the
        ''' client's settings.
        ''' </summary>
        Public Shared Async Function GetUserGroupInfosAsync(webApiClient As IWebApiClient) As Task(Of IEnumerable(Of UserGroupInfo))
            SyncLock SyncLockObject
                If Not UserGroupInfoCacheData Is Nothing AndAlso UserGroupInfoCacheData.SettingsEquals(webApiClient.CurrentSettings) Then Return UserGroupInfoCacheData.Data
            End SyncLock

            Dim newUserGroupInfoData = Await webApiClient.GetUserGroupInfos(True)

            SyncLock SyncLockObject
                UserGroupInfoCacheData = New CacheData(Of IEnumerable(Of UserGroupInfo))(webApiClient.CurrentSettings, newUserGroupInfoData)
                Return newUserGroupInfoData
            End SyncLock
        End Function
        Public Shared Sub ResetUserGroupInfo()
            SyncLock SyncLockObject
                UserGroupInfoCacheData = Nothing
            End SyncLock
        End Sub

#End Region

#Region "Keywords"

        Private Shared Property KeywordsCacheData As CacheData(Of IEnumerable(Of Keyword)) = Nothing
        ''' <summary>
        ''' Keywords follow the same pattern; ResetKeywords clears only this slot.
        ''' </summary>
        Public Shared Async Function GetKeywordsAsync(webApiClient As IWebApiClient) As Task(Of IEnumerable(Of Keyword))
            SyncLock SyncLockObject
                If Not KeywordsCacheData Is Nothing AndAlso KeywordsCacheData.SettingsEquals(webApiClient.CurrentSettings) Then Return KeywordsCacheData.Data
            End SyncLock

            Dim newKeywordsData = Await webApiClient.GetKeywords()
            SyncLock SyncLockObject
                KeywordsCacheData = New CacheData(Of IEnumerable(Of Keyword))(webApiClient.CurrentSettings, newKeywordsData)
                Return newKeywordsData
            End SyncLock
        End Function
        Public Shared Sub ResetKeywords()
            SyncLock SyncLockObject
                KeywordsCacheData = Nothing
            End SyncLock
        End Sub

#End Region

#Region "Document-Eigenschaften"

        Private Shared Property StateChoicesCacheData As CacheData(Of String()) = Nothing
        ''' <summary>
        ''' Loads the choice values of the library field titled "Status" and caches them per site
        ''' URL and list title.
        ''' </summary>
        Public Shared Async Function GetStateChoicesAsync(documentLibrary As DocumentLibrary) As Task(Of String())
            SyncLock SyncLockObject
                If (Not StateChoicesCacheData Is Nothing AndAlso StateChoicesCacheData.SettingsEquals(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title)) Then Return StateChoicesCacheData.Data
            End SyncLock

            Dim statusField As FieldChoice

            Dim cc = documentLibrary.ListDefinition.Client.Context
            ' The title is first mapped to the field's internal name through the list definition,
            ' then looked up on the SharePoint list.
            Dim field = documentLibrary.SPList.Fields.GetByInternalNameOrTitle(documentLibrary.ListDefinition.GetFieldDefinitionByTitle("Status").InternalName)
            statusField = cc.CastTo(Of FieldChoice)(field)
            ' Requests only the Choices property, read through the FieldMultiChoice base type, to
            ' keep the round trip small. Choices is not readable before ExecuteQueryAsync has run.
            cc.Load(statusField, Function(f) CType(CType(f, FieldMultiChoice).Choices, Object))

            Await cc.ExecuteQueryAsync()

            SyncLock SyncLockObject
                ' The same Choices array is both cached and returned, so callers share one
                ' instance with the cache.
                StateChoicesCacheData = New CacheData(Of String())(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title, DirectCast(statusField, FieldMultiChoice).Choices)
                Return CType(statusField, FieldMultiChoice).Choices
            End SyncLock
        End Function

        Private Shared Property PriorityChoicesCacheData As CacheData(Of String()) = Nothing
        ''' <summary>
        ''' Same steps as GetStateChoicesAsync for the field titled "Priorität", with a separate
        ''' slot, so the two lists never overwrite each other.
        ''' </summary>
        Public Shared Async Function GetPriorityChoicesAsync(documentLibrary As DocumentLibrary) As Task(Of String())
            SyncLock SyncLockObject
                If (Not PriorityChoicesCacheData Is Nothing AndAlso PriorityChoicesCacheData.SettingsEquals(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title)) Then Return PriorityChoicesCacheData.Data
            End SyncLock

            Dim priorityField As FieldChoice

            Dim cc = documentLibrary.ListDefinition.Client.Context
            Dim field = documentLibrary.SPList.Fields.GetByInternalNameOrTitle(documentLibrary.ListDefinition.GetFieldDefinitionByTitle("Priorität").InternalName)
            priorityField = cc.CastTo(Of FieldChoice)(field)
            cc.Load(priorityField, Function(f) CType(CType(f, FieldMultiChoice).Choices, Object))
            Await cc.ExecuteQueryAsync()

            SyncLock SyncLockObject
                PriorityChoicesCacheData = New CacheData(Of String())(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title, DirectCast(priorityField, FieldMultiChoice).Choices)
                Return CType(priorityField, FieldMultiChoice).Choices
            End SyncLock
        End Function

#End Region

#Region "Folder"

        Private Shared Property FolderItemsCacheData As CacheData(Of IEnumerable(Of FolderItem)) = Nothing
        ''' <summary>
        ''' Caches the library's folder items under the library's site URL and list title.
        ''' </summary>
        Public Shared Async Function GetFolderItemsAsync(documentLibrary As DocumentLibrary) As Task(Of IEnumerable(Of FolderItem))
            SyncLock SyncLockObject
                If (Not FolderItemsCacheData Is Nothing AndAlso FolderItemsCacheData.SettingsEquals(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title)) Then Return FolderItemsCacheData.Data
            End SyncLock

            ' The query definition is built on the library, and its GetFolderItemsAsync does the
            ' actual load.
            Dim folderQueryDefinition = New FolderQueryDefinition(documentLibrary)

            Dim newFolderItemsData = Await folderQueryDefinition.GetFolderItemsAsync
            SyncLock SyncLockObject
                FolderItemsCacheData = New CacheData(Of IEnumerable(Of FolderItem))(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title, newFolderItemsData)
                Return newFolderItemsData
            End SyncLock
        End Function

        Private Shared Property BelegkreisItemsCacheData As CacheData(Of IEnumerable(Of CustomListItem)) = Nothing
        ''' <summary>
        ''' The items come from the Belegkreis list on the same client, but the cache key is the
        ''' calling document library's URL and title, so another library title forces a reload.
        ''' </summary>
        Public Shared Async Function GetBelegkreisItemsAsync(documentLibrary As DocumentLibrary) As Task(Of IEnumerable(Of CustomListItem))
            SyncLock SyncLockObject
                If (Not BelegkreisItemsCacheData Is Nothing AndAlso BelegkreisItemsCacheData.SettingsEquals(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title)) Then Return BelegkreisItemsCacheData.Data
            End SyncLock

            Dim belegkreisField = documentLibrary.ListDefinition.GetFieldDefinitionByTitle("Belegkreis")
            ' CreateBelegkreisLibraryAsync builds the library from a new list definition on the
            ' document library's client; its Items are what gets cached.
            Dim loadedBelegkreisLibrary = Await BelegkreisLibrary.CreateBelegkreisLibraryAsync(New BelegkreisListDefinition(documentLibrary.ListDefinition.Client))

            SyncLock SyncLockObject
                ' Items is read twice, once to store and once to return, both inside the lock.
                BelegkreisItemsCacheData = New CacheData(Of IEnumerable(Of CustomListItem))(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title, loadedBelegkreisLibrary.Items)
                Return loadedBelegkreisLibrary.Items
            End SyncLock
        End Function
        Public Shared Sub ResetBelegkreisItems()
            SyncLock SyncLockObject
                BelegkreisItemsCacheData = Nothing
            End SyncLock
        End Sub

        Private Shared Property BelegartItemsCacheData As CacheData(Of IEnumerable(Of CustomListItem)) = Nothing
        ''' <summary>
        ''' Same flow as GetBelegkreisItemsAsync, for the Belegart list with its own slot and reset
        ''' method.
        ''' </summary>
        Public Shared Async Function GetBelegartItemsAsync(documentLibrary As DocumentLibrary) As Task(Of IEnumerable(Of CustomListItem))
            SyncLock SyncLockObject
                If (Not BelegartItemsCacheData Is Nothing AndAlso BelegartItemsCacheData.SettingsEquals(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title)) Then Return BelegartItemsCacheData.Data
            End SyncLock

            Dim belegartField = documentLibrary.ListDefinition.GetFieldDefinitionByTitle("Belegart")
            Dim loadedBelegartLibrary = Await BelegartLibrary.CreateBelegartLibraryAsync(New BelegartListDefinition(documentLibrary.ListDefinition.Client))

            SyncLock SyncLockObject
                BelegartItemsCacheData = New CacheData(Of IEnumerable(Of CustomListItem))(documentLibrary.ListDefinition.Client.Url, documentLibrary.ListDefinition.Title, loadedBelegartLibrary.Items)
                Return loadedBelegartLibrary.Items
            End SyncLock
        End Function
        Public Shared Sub ResetBelegartItems()
            SyncLock SyncLockObject
                BelegartItemsCacheData = Nothing
            End SyncLock
        End Sub

#End Region

#Region "UserPermission"

        Private Shared Property UserPermissionCacheData As CacheData(Of UserPermissionsData) = Nothing
        ''' <summary>
        ''' Answers from cache only when the settings match and this exact user and folder pair is
        ''' stored; any other case reloads the user's full permission map from the web API.
        ''' </summary>
        Public Shared Async Function GetUserPermissionAsync(webApiClient As IWebApiClient, userName As String, folderId As Integer) As Task(Of Boolean)
            SyncLock SyncLockObject
                If Not UserPermissionCacheData Is Nothing AndAlso UserPermissionCacheData.SettingsEquals(webApiClient.CurrentSettings) Then
                    If UserPermissionCacheData.Data.ContainsPermission(userName, folderId) Then Return UserPermissionCacheData.Data.GetPermission(userName, folderId)
                End If
            End SyncLock

            ' Fetches all permissions for the user, not just the requested folder, so later checks
            ' of other folders for this user are answered from cache.
            Dim newUserPermissionData = Await webApiClient.GetUserPermissionsAsync(userName)
            SyncLock SyncLockObject
                ' A settings change discards every user's cached permissions by starting a fresh
                ' container; with matching settings, other users' entries are kept.
                If UserPermissionCacheData Is Nothing OrElse Not UserPermissionCacheData.SettingsEquals(webApiClient.CurrentSettings) Then UserPermissionCacheData = New CacheData(Of UserPermissionsData)(webApiClient.CurrentSettings, New UserPermissionsData())
                UserPermissionCacheData.Data.AddPermissions(userName, newUserPermissionData)
                ' A folder still missing after the reload yields False but is not stored, so the
                ' next call for it fetches again.
                If UserPermissionCacheData.Data.ContainsPermission(userName, folderId) Then Return UserPermissionCacheData.Data.GetPermission(userName, folderId)
                Return False
            End SyncLock
        End Function

#End Region

#Region "SiteUpgrade"

        Private Shared Property SiteUpgradeCacheData As CacheData(Of SiteUpgradeResult) = Nothing
        ''' <summary>
        ''' Site upgrade info is cached once per client settings and has no reset method of its own,
        ''' so only Reset clears it.
        ''' </summary>
        Public Shared Async Function GetSiteUpgradeInfoAsync(webApiClient As IWebApiClient) As Task(Of SiteUpgradeResult)
            SyncLock SyncLockObject
                If (Not SiteUpgradeCacheData Is Nothing AndAlso SiteUpgradeCacheData.SettingsEquals(webApiClient.CurrentSettings)) Then Return SiteUpgradeCacheData.Data
            End SyncLock

            Dim newSiteUpgradeData = Await webApiClient.CheckSiteUpgradeAsync()
            SyncLock SyncLockObject
                SiteUpgradeCacheData = New CacheData(Of SiteUpgradeResult)(webApiClient.CurrentSettings, newSiteUpgradeData)
                Return newSiteUpgradeData
            End SyncLock
        End Function

#End Region

    End Class
End Namespace

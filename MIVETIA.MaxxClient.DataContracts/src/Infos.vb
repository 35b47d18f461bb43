' Data contracts exchanged with the Maxx Web API (JSON, PascalCase). Members are those the clients read and write.

Public Class LicenseInfo
    Public Property UsersCount As Integer
End Class

Public Class UserInfo
    Public Property ObjectId As Guid
    Public Property DisplayName As String
    Public Property LoginName As String
    Public Property UserPrincipalName As String
End Class

Public Class UserGroupInfo
    Public Property ObjectId As Guid
    Public Property Name As String
    Public Property Selected As Boolean
End Class

''' <summary>
''' SiteSetupAsync posts this object as the JSON body to Management/SiteSetup and reads a
''' SiteSetupResult back, which carries a DocumentLibraryName of its own.
''' </summary>
Public Class SiteSetup
    Public Property DocumentLibraryName As String
    ''' <summary>The library's new root folders (the settings wizard's), created with it.</summary>
    Public Property RootFolderNames As IEnumerable(Of String)
End Class

Public Class SiteSetupResult
    Public Property DocumentLibraryName As String
End Class

''' <summary>
''' CheckSiteUpgradeAsync fills DocumentLibraryName from CurrentSettings when it is called, so a
''' settings change before the call changes which library is sent.
''' </summary>
Public Class SiteUpgrade
    Public Property DocumentLibraryName As String
End Class

Public Class SiteUpgradeResult
    Public Property DocumentLibraryName As String
End Class

Public Class DocumentReadState
    Public Property DocumentUniqueId As Guid
    Public Property ContentVersion As Integer
    Public Property DocConcurrencyNumber As Integer
    Public Property IsUnread As Boolean
End Class

''' <summary>
''' GetSyncLogItemsAsync reads a sequence of these from the response body of
''' Management/GetSyncLogItems.
''' </summary>
Public Class SyncLogItem
    Public Property Id As Integer
    Public Property Action As SyncAction
    Public Property State As SyncLogState
    Public Property Title As String
End Class

''' <summary>
''' GetDocumentContent and ConvertDocumentContent both post this type to Document/ConvertContent.
''' The first sets DocumentUniqueId and leaves Content as Nothing; the second sets Content instead.
''' </summary>
Public Class ConvertDocumentContentRequestData
    Public Property DocumentLibraryName As String
    Public Property DocumentUniqueId As Guid
    Public Property Content As Byte()
    Public Property FileNameExtension As String
    Public Property TargetFormat As String
End Class

''' <summary>
''' Both ids are nullable, like the id pairs the Kontakt calls take, so a contact can be known by
''' either id.
''' </summary>
Public Class KontaktInfo
    Public Property Title As String
    Public Property WorxxKontaktId As Integer?
    Public Property FaktAdressenId As Integer?
End Class

''' <summary>
''' MergeKontaktAsync sends both contacts and the library name together in one JSON body.
''' </summary>
Public Class MergeKontaktRequestData
    Public Property DocumentLibraryName As String
    Public Property SourceKontakt As KontaktInfo
    Public Property TargetKontakt As KontaktInfo
End Class

''' <summary>
''' UpdateProduktInfoAsync posts this object unchanged, with no library name alongside.
''' </summary>
Public Class ProduktInfo
    Public Property Title As String
    Public Property WorxxProduktId As Integer?
    Public Property FaktArtikelId As Integer?
End Class

Public Class BelegInfo
    Public Property Title As String
    Public Property WorxxBelegId As Integer?
    Public Property WorxxBelegkreisId As Integer?
    Public Property WorxxBelegartId As Integer?
    Public Property WorxxBuchungsJahr As Integer?
    Public Property WorxxBuchungsMonat As Integer?
End Class

Public Class BelegkreisInfo
    Public Property BelegkreisId As Integer
    Public Property Title As String
    Public Property OrderNumber As Integer
    Public Property Kuerzel As String
End Class

Public Class BelegartInfo
    Public Property BelegartId As Integer
    Public Property Title As String
    Public Property OrderNumber As Integer
End Class

''' <summary>
''' Carries many Beleg ids in one object, whereas the shown Kontakt and Produkt existence checks
''' send single ids in the query string.
''' </summary>
Public Class GetBelegeDocumentsExistsRequestData
    Public Property DocumentLibraryName As String
    Public Property WorxxBelegIds As IEnumerable(Of Integer)
End Class

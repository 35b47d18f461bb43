' Stand-in for the SharePoint client object model (Microsoft.SharePoint.Client, not the product): only the members the
' MaxxClient code calls. As in the real library, loads and changes are queued and run on ExecuteQuery, here against the
' site store (SiteStore.vb). Sign-in is not rebuilt: a request needs credentials or a bearer header, any token is taken.

Namespace Global.Microsoft.SharePoint.Client

    Public Class ServerException
        Inherits Exception
        Public ReadOnly Property ServerErrorTypeName As String
        Public Sub New(message As String, serverErrorTypeName As String)
            MyBase.New(message)
            Me.ServerErrorTypeName = serverErrorTypeName
        End Sub
    End Class

    Public Class ClientResult(Of T)
        Public Property Value As T
    End Class

    Public Class SharePointOnlineCredentials
        Implements Net.ICredentials
        Public ReadOnly Property UserName As String
        ''' <summary>
        ''' The password is ignored, and GetCredential hands back the user name with an empty
        ''' password; the real SharePointOnlineCredentials uses the password to sign in to
        ''' SharePoint Online.
        ''' </summary>
        Public Sub New(username As String, password As Security.SecureString)
            Me.UserName = username
        End Sub
        Public Function GetCredential(uri As Uri, authType As String) As Net.NetworkCredential Implements Net.ICredentials.GetCredential
            Return New Net.NetworkCredential(UserName, "")
        End Function
    End Class

    Public Class WebRequestExecutor
        Public ReadOnly Property RequestHeaders As New Net.WebHeaderCollection
    End Class

    Public Class WebRequestEventArgs
        Inherits EventArgs
        Public ReadOnly Property WebRequestExecutor As New WebRequestExecutor
    End Class

    Public Enum BaseType
        GenericList = 0
        DocumentLibrary = 1
    End Enum
    Public Enum FileSystemObjectType
        File = 0
        Folder = 1
    End Enum
    Public Enum MoveOperations
        None = 0
        Overwrite = 1
    End Enum
    Public Enum IconSize
        Size16 = 0
        Size32 = 1
        Size256 = 2
    End Enum
    Public Enum PermissionKind
        ViewListItems = 1
        EditListItems = 3
    End Enum

    Public Class BasePermissions
        Friend CanEdit As Boolean
        ''' <summary>
        ''' Every kind other than ViewListItems answers with CanEdit alone, so any kind the stub
        ''' does not name also counts as granted whenever the item is editable; the real
        ''' BasePermissions checks the bit of each requested kind in its permission mask.
        ''' </summary>
        Public Function Has(perm As PermissionKind) As Boolean
            Return perm = PermissionKind.ViewListItems OrElse CanEdit
        End Function
    End Class

    Public Class ClientContext
        Implements IDisposable

        Public ReadOnly Property Url As String
        Public ReadOnly Property Web As Web
        Public Property Credentials As Net.ICredentials
        Public Property DisableReturnValueCache As Boolean
        Public Event ExecutingWebRequest As EventHandler(Of WebRequestEventArgs)

        Friend ReadOnly Actions As New List(Of Action(Of SiteData))
        Friend ReadOnly Pending As New List(Of ClientObject)

        Public Sub New(webFullUrl As String)
            Url = webFullUrl.TrimEnd("/"c)
            Web = New Web(Me)
        End Sub

        ''' <summary>The signed-in user: the credentials' user, or the application on the token path.</summary>
        Friend ReadOnly Property UserLogin As String
            Get
                Return If(TryCast(Credentials, SharePointOnlineCredentials)?.UserName, "maxx-app@" & New Uri(Url).Host)
            End Get
        End Property

        Friend Sub Queue(action As Action(Of SiteData))
            Actions.Add(action)
        End Sub

        ''' <summary>
        ''' The retrievals are ignored: ExecuteQuery refreshes every property of the object. The
        ''' real Load fetches only the listed properties, and reading any other property throws
        ''' until it is loaded.
        ''' </summary>
        Public Sub Load(Of T As ClientObject)(clientObject As T, ParamArray retrievals As Expression(Of Func(Of T, Object))())
            Pending.Add(clientObject)
        End Sub

        ''' <summary>
        ''' The collection itself is returned and is filled in place on ExecuteQuery; the real
        ''' LoadQuery returns a separate result set and leaves the collection unloaded.
        ''' </summary>
        Public Function LoadQuery(Of T As ClientObject)(clientObjects As ClientObjectCollection(Of T)) As IEnumerable(Of T)
            Pending.Add(clientObjects)
            Return clientObjects
        End Function

        Public Function CastTo(Of T As ClientObject)(obj As ClientObject) As T
            Dim result = DirectCast(Activator.CreateInstance(GetType(T), System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, New Object() {Me}, Nothing), T)
            obj.CopyTo(result)
            Return result
        End Function

        Public Sub ExecuteQuery()
            Dim args As New WebRequestEventArgs
            RaiseEvent ExecutingWebRequest(Me, args)
            If Credentials Is Nothing AndAlso String.IsNullOrEmpty(args.WebRequestExecutor.RequestHeaders("Authorization")) Then
                Throw New Net.WebException("The remote server returned an error: (401) Unauthorized.")
            End If
            Dim work = Actions.ToList()
            Dim toRefresh = Pending.Distinct().ToList()
            Actions.Clear()
            Pending.Clear()
            SiteStore.Run(Url, Function(site)
                                   Dim user = site.EnsureUser(UserLogin)
                                   For Each action In work
                                       action(site)
                                   Next
                                   Web.Refresh(site)
                                   For Each o In toRefresh
                                       o.Refresh(site)
                                   Next
                                   Return user
                               End Function)
        End Sub

        Public Overridable Function ExecuteQueryAsync() As Task
            Return Task.Run(AddressOf ExecuteQuery)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class ClientObject
        Public ReadOnly Property Context As ClientContext
        Protected Friend Sub New(context As ClientContext)
            Me.Context = context
        End Sub
        Friend Overridable Sub Refresh(site As SiteData)
        End Sub
        Friend Overridable Sub CopyTo(target As ClientObject)
        End Sub
        Friend Function CurrentUserId(site As SiteData) As Integer
            Return site.EnsureUser(Context.UserLogin).Id
        End Function
    End Class

    Public MustInherit Class ClientObjectCollection(Of T)
        Inherits ClientObject
        Implements IEnumerable(Of T)
        Protected Friend ReadOnly Items As New List(Of T)
        Protected Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        ''' <summary>
        ''' This answers zero before ExecuteQuery has filled Items; the real Count throws when the
        ''' collection has not been loaded.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        ''' <summary>
        ''' Enumerating a collection that is not yet loaded yields nothing here; the real collection
        ''' throws CollectionNotInitializedException.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Web
        Inherits ClientObject
        Public ReadOnly Property Title As String
        Public ReadOnly Property Url As String
        Public ReadOnly Property ServerRelativeUrl As String
        Public ReadOnly Property Lists As ListCollection
        Public ReadOnly Property CurrentUser As User

        Friend Sub New(context As ClientContext)
            MyBase.New(context)
            Lists = New ListCollection(context)
            CurrentUser = New User(context, Nothing)
        End Sub

        Friend Overrides Sub Refresh(site As SiteData)
            _Title = site.Title
            _Url = site.Url
            _ServerRelativeUrl = site.ServerRelativeUrl
        End Sub

        Public Function EnsureUser(logonName As String) As User
            Dim user As New User(Context, logonName)
            Context.Queue(Sub(site) site.EnsureUser(logonName))
            Context.Pending.Add(user)
            Return user
        End Function

        Public Function GetFileByUrl(serverRelativeUrl As String) As File
            Return New File(Context, Nothing, serverRelativeUrl)
        End Function

        ''' <summary>
        ''' The value is worked out at once from the file extension alone, and progId and size are
        ''' ignored. For example, "Report.DOCX" gives "icdocx.png", and a name whose extension is
        ''' empty gives "icgen.gif". The real MapToIcon asks the server, and its result is set only
        ''' after ExecuteQuery.
        ''' </summary>
        Public Function MapToIcon(fileName As String, progId As String, size As IconSize) As ClientResult(Of String)
            Dim ext = IO.Path.GetExtension(If(fileName.Contains("."), fileName, "." & fileName)).TrimStart("."c).ToLowerInvariant()
            Return New ClientResult(Of String) With {.Value = If(ext = "", "icgen.gif", $"ic{ext}.png")}
        End Function
    End Class

    Public Class ListCollection
        Inherits ClientObjectCollection(Of List)
        Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
        Public Function GetByTitle(title As String) As List
            Return New List(Context, title)
        End Function
        Friend Overrides Sub Refresh(site As SiteData)
            Items.Clear()
            For Each listData In site.Lists
                Dim list As New List(Context, listData.Title)
                list.Refresh(site)
                Items.Add(list)
            Next
        End Sub
    End Class

    Public Class List
        Inherits ClientObject
        Friend ReadOnly Key As String
        Public ReadOnly Property Title As String
        Public ReadOnly Property Id As Guid
        Public ReadOnly Property BaseType As BaseType
        Public ReadOnly Property Hidden As Boolean
        Public ReadOnly Property ItemCount As Integer
        Public ReadOnly Property RootFolder As Folder
        Public ReadOnly Property Fields As FieldCollection

        Friend Sub New(context As ClientContext, title As String)
            MyBase.New(context)
            Key = title
            _Title = title
            RootFolder = New Folder(context, Me)
            Fields = New FieldCollection(context, Me)
        End Sub

        Friend Function Data(site As SiteData) As ListData
            Return site.GetList(Key)
        End Function

        Friend Overrides Sub Refresh(site As SiteData)
            Dim d = Data(site)
            _Title = d.Title
            _Id = d.Id
            _BaseType = CType(d.BaseType, BaseType)
            _Hidden = d.Hidden
            _ItemCount = d.LiveItems.Count()
            RootFolder.Refresh(site)
        End Sub

        Public Function GetItems(query As CamlQuery) As ListItemCollection
            Return New ListItemCollection(Context, Me, query)
        End Function

        Public Function GetItemById(id As Integer) As ListItem
            Dim item As New ListItem(Context, Me) With {.ItemId = id}
            Context.Pending.Add(item)
            Return item
        End Function

        Public Function GetItemByUniqueId(uniqueId As Guid) As ListItem
            Dim item As New ListItem(Context, Me) With {.UniqueKey = uniqueId}
            Context.Pending.Add(item)
            Return item
        End Function

        Public Function AddItem(parameters As ListItemCreationInformation) As ListItem
            Dim item As New ListItem(Context, Me)
            item.Creator = Function(site, list)
                               Dim dir = list.Url
                               Dim isFolder = parameters.UnderlyingObjectType = FileSystemObjectType.Folder
                               If isFolder AndAlso list.FindFile($"{dir}/{parameters.LeafName}") IsNot Nothing Then
                                   Throw New ServerException($"A file or folder with the name {dir}/{parameters.LeafName} already exists.", "Microsoft.SharePoint.SPException")
                               End If
                               Return list.NewItem(dir, parameters.LeafName, isFolder, item.CurrentUserId(site))
                           End Function
            Return item
        End Function
    End Class

    Public Class ListItemCreationInformation
        Public Property UnderlyingObjectType As FileSystemObjectType
        Public Property LeafName As String
    End Class

    Public Class CamlQuery
        Public Property ViewXml As String
        Public Property FolderServerRelativeUrl As String
        Public Property ListItemCollectionPosition As ListItemCollectionPosition
    End Class

    Public Class ListItemCollectionPosition
        Public Property PagingInfo As String
    End Class

    Public Class ListItemCollection
        Inherits ClientObjectCollection(Of ListItem)
        Private ReadOnly List As List
        Private ReadOnly ViewXml, Folder, PagingInfo As String
        Public ReadOnly Property ListItemCollectionPosition As ListItemCollectionPosition

        Friend Sub New(context As ClientContext, list As List, query As CamlQuery)
            MyBase.New(context)
            Me.List = list
            ViewXml = query.ViewXml
            Folder = query.FolderServerRelativeUrl
            PagingInfo = query.ListItemCollectionPosition?.PagingInfo
            context.Pending.Add(Me)
        End Sub

        Friend Overrides Sub Refresh(site As SiteData)
            Dim data = List.Data(site)
            Dim nextPage As String = Nothing
            Items.Clear()
            For Each found In SiteStore.Query(site, data, ViewXml, Folder, PagingInfo, nextPage)
                Dim item As New ListItem(Context, List) With {.ItemId = found.Id}
                item.Fill(site, data, found)
                Items.Add(item)
            Next
            _ListItemCollectionPosition = If(nextPage Is Nothing, Nothing, New ListItemCollectionPosition With {.PagingInfo = nextPage})
        End Sub
    End Class

    Public Class ListItem
        Inherits ClientObject
        Friend ItemId As Integer
        Friend UniqueKey As Guid?
        Friend Creator As Func(Of SiteData, ListData, ItemData)
        Friend LoadedVersion As Integer?
        Private ReadOnly Changes As New List(Of KeyValuePair(Of String, Object))
        Public ReadOnly Property FieldValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property ParentList As List
        Public ReadOnly Property File As File

        Friend Sub New(context As ClientContext, list As List)
            MyBase.New(context)
            ParentList = list
            File = New File(context, Me, Nothing)
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return ItemId
            End Get
        End Property

        Default Public Property Item(fieldName As String) As Object
            Get
                Dim value As Object = Nothing
                FieldValues.TryGetValue(fieldName, value)
                Return value
            End Get
            Set(value As Object)
                FieldValues(fieldName) = value
                Changes.Add(New KeyValuePair(Of String, Object)(fieldName, value))
            End Set
        End Property

        ''' <summary>Finds the item in the store; an added item is created the first time.</summary>
        Friend Function Target(site As SiteData, list As ListData) As ItemData
            If ItemId = 0 AndAlso Creator IsNot Nothing Then
                ItemId = Creator(site, list).Id
                Creator = Nothing
            ElseIf ItemId = 0 AndAlso UniqueKey.HasValue Then
                Dim found = list.LiveItems.FirstOrDefault(Function(i) i.UniqueId = UniqueKey.Value)
                If found Is Nothing Then Throw New ServerException("Item does not exist. It may have been deleted by another user.", "Microsoft.SharePoint.SPException")
                ItemId = found.Id
            End If
            Return list.GetItem(ItemId)
        End Function

        Friend Sub Fill(site As SiteData, list As ListData, data As ItemData)
            ItemId = data.Id
            FieldValues.Clear()
            For Each name In list.Fields.Select(Function(f) f.InternalName).Concat(data.Values.Keys).Concat({"ID", "UniqueId", "Created", "Modified", "Author", "Editor", "FileRef", "FileLeafRef", "FileDirRef", "FSObjType", "File_x0020_Size", "File_x0020_Type", "ContentVersion", "DocConcurrencyNumber", "FolderChildCount"}).Distinct(StringComparer.OrdinalIgnoreCase)
                FieldValues(name) = SiteStore.GetValue(site, list, data, name)
            Next
            LoadedVersion = data.Version
            File.Refresh(site)
        End Sub

        Friend Overrides Sub Refresh(site As SiteData)
            Dim list = ParentList.Data(site)
            Fill(site, list, Target(site, list))
        End Sub

        Public Sub Update()
            Dim written = Changes.ToList()
            Changes.Clear()
            Context.Queue(Sub(site)
                              Dim list = ParentList.Data(site)
                              Dim data = Target(site, list)
                              If LoadedVersion.HasValue AndAlso LoadedVersion.Value <> data.Version Then
                                  Throw New ServerException("Version conflict.", "Microsoft.SharePoint.Client.VersionConflictException")
                              End If
                              For Each change In written
                                  SiteStore.SetValue(site, list, data, change.Key, change.Value)
                              Next
                              data.Version += 1
                              data.Modified = Date.UtcNow
                              data.EditorId = CurrentUserId(site)
                              LoadedVersion = data.Version
                          End Sub)
            Context.Pending.Add(Me)
        End Sub

        Private Sub Remove(recycle As Boolean)
            Context.Queue(Sub(site)
                              Dim list = ParentList.Data(site)
                              Dim data = Target(site, list)
                              For Each gone In list.LiveItems.Where(Function(i) i Is data OrElse i.Dir.StartsWith(data.Path & "/", StringComparison.OrdinalIgnoreCase)).ToList()
                                  If recycle Then gone.Recycled = True Else list.Items.Remove(gone)
                              Next
                          End Sub)
        End Sub

        ''' <summary>
        ''' Nothing is returned here; the real ListItem.Recycle returns a ClientResult(Of Guid) that
        ''' holds the id of the recycle-bin entry.
        ''' </summary>
        Public Sub Recycle()
            Remove(True)
        End Sub

        Public Sub DeleteObject()
            Remove(False)
        End Sub

        Public Function GetUserEffectivePermissions(userName As String) As ClientResult(Of BasePermissions)
            Dim result As New ClientResult(Of BasePermissions)
            Context.Queue(Sub(site)
                              Dim data = Target(site, ParentList.Data(site))
                              Dim upn = site.EnsureUser(userName).UserPrincipalName
                              result.Value = New BasePermissions With {.CanEdit = Not data.ReadOnlyUsers.Contains(upn, StringComparer.OrdinalIgnoreCase)}
                          End Sub)
            Return result
        End Function
    End Class

    Public Class Folder
        Inherits ClientObject
        Private ReadOnly List As List
        Public ReadOnly Property ServerRelativeUrl As String
        Public ReadOnly Property Files As FileCollection

        Friend Sub New(context As ClientContext, list As List)
            MyBase.New(context)
            Me.List = list
            Files = New FileCollection(context, list)
        End Sub

        Friend Overrides Sub Refresh(site As SiteData)
            _ServerRelativeUrl = List.Data(site).Url
        End Sub
    End Class

    Public Class FileCreationInformation
        Public Property ContentStream As Stream
        Public Property Content As Byte()
        Public Property Overwrite As Boolean
        Public Property Url As String
    End Class

    Public Class FileCollection
        Inherits ClientObject
        Private ReadOnly List As List
        Friend Sub New(context As ClientContext, list As List)
            MyBase.New(context)
            Me.List = list
        End Sub

        Public Function Add(parameters As FileCreationInformation) As File
            Dim content As Byte() = parameters.Content
            If parameters.ContentStream IsNot Nothing Then
                Using ms As New MemoryStream
                    parameters.ContentStream.CopyTo(ms)
                    content = ms.ToArray()
                End Using
            End If
            Dim item As New ListItem(Context, List)
            item.Creator = Function(site, data)
                               Dim url = parameters.Url
                               If Not url.StartsWith("/") Then url = $"{data.Url}/{url}"
                               Dim existing = data.FindFile(url)
                               If existing IsNot Nothing AndAlso Not parameters.Overwrite Then
                                   Throw New ServerException($"A file with the name {url} already exists.", "Microsoft.SharePoint.SPException")
                               End If
                               Dim target = If(existing, data.NewItem(url.Substring(0, url.LastIndexOf("/"c)), url.Substring(url.LastIndexOf("/"c) + 1), False, item.CurrentUserId(site)))
                               If existing IsNot Nothing Then existing.Version += 1
                               SiteStore.WriteContent(site, target, content)
                               target.ContentVersion += 1
                               Return target
                           End Function
            Context.Queue(Sub(site)
                              Dim data = List.Data(site)
                              item.Target(site, data)
                          End Sub)
            Return item.File
        End Function
    End Class

    Public Class File
        Inherits ClientObject
        Private ReadOnly Owner As ListItem
        Private ReadOnly Url As String
        Public ReadOnly Property Exists As Boolean
        Public ReadOnly Property ServerRelativeUrl As String
        Public ReadOnly Property Name As String

        Friend Sub New(context As ClientContext, owner As ListItem, url As String)
            MyBase.New(context)
            Me.Owner = owner
            Me.Url = url
        End Sub

        Public ReadOnly Property ListItemAllFields As ListItem
            Get
                Return Owner
            End Get
        End Property

        Private Function Locate(site As SiteData) As Tuple(Of ListData, ItemData)
            If Owner IsNot Nothing Then
                Dim list = Owner.ParentList.Data(site)
                Return Tuple.Create(list, Owner.Target(site, list))
            End If
            For Each list In site.Lists
                Dim found = list.FindFile(Url)
                If found IsNot Nothing AndAlso Not found.IsFolder Then Return Tuple.Create(list, found)
            Next
            Return Nothing
        End Function

        Friend Overrides Sub Refresh(site As SiteData)
            Dim found = If(Owner IsNot Nothing AndAlso Owner.ItemId = 0, Nothing, Locate(site))
            _Exists = found IsNot Nothing
            _ServerRelativeUrl = found?.Item2.Path
            _Name = found?.Item2.Leaf
        End Sub

        Public Function OpenBinaryStream() As ClientResult(Of Stream)
            Dim result As New ClientResult(Of Stream)
            Context.Queue(Sub(site)
                              Dim found = Locate(site)
                              If found Is Nothing Then Throw New ServerException("File Not Found.", "System.IO.FileNotFoundException")
                              result.Value = New MemoryStream(SiteStore.ReadContent(site, found.Item2))
                          End Sub)
            Return result
        End Function

        Public Sub MoveTo(newUrl As String, flags As MoveOperations)
            Context.Queue(Sub(site)
                              Dim found = Locate(site)
                              If found.Item1.FindFile(newUrl) IsNot Nothing AndAlso flags <> MoveOperations.Overwrite Then
                                  Throw New ServerException($"A file with the name {newUrl} already exists.", "Microsoft.SharePoint.SPException")
                              End If
                              found.Item2.Dir = newUrl.Substring(0, newUrl.LastIndexOf("/"c))
                              found.Item2.Leaf = newUrl.Substring(newUrl.LastIndexOf("/"c) + 1)
                          End Sub)
        End Sub
    End Class

    Public Class FieldCollection
        Inherits ClientObject
        Private ReadOnly List As List
        Friend Sub New(context As ClientContext, list As List)
            MyBase.New(context)
            Me.List = list
        End Sub
        Public Function GetByInternalNameOrTitle(strName As String) As Field
            Return New Field(Context) With {.List = List, .Key = strName}
        End Function
    End Class

    Public Class Field
        Inherits ClientObject
        Friend List As List
        Friend Key As String
        Public ReadOnly Property Id As Guid
        Public ReadOnly Property InternalName As String

        Protected Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub

        Friend Overrides Sub CopyTo(target As ClientObject)
            Dim field = DirectCast(target, Field)
            field.List = List
            field.Key = Key
        End Sub

        Friend Overrides Sub Refresh(site As SiteData)
            Dim data = List.Data(site).FindField(Key)
            If data Is Nothing Then Throw New ServerException($"Column '{Key}' does not exist. It may have been deleted by another user.", "System.ArgumentException")
            _Id = data.Id
            _InternalName = data.InternalName
            Dim choice = TryCast(Me, FieldMultiChoice)
            If choice IsNot Nothing Then choice.Choices = data.Choices.ToArray()
        End Sub
    End Class

    Public Class FieldMultiChoice
        Inherits Field
        Public Property Choices As String()
        Protected Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
    End Class

    Public Class FieldChoice
        Inherits FieldMultiChoice
        Protected Friend Sub New(context As ClientContext)
            MyBase.New(context)
        End Sub
    End Class

    Public Class FieldLookupValue
        Public Property LookupId As Integer
        Public Property LookupValue As String
    End Class

    Public Class FieldUserValue
        Inherits FieldLookupValue
        Public Property Email As String
        Friend LoginName As String
        Public Shared Function FromUser(userName As String) As FieldUserValue
            Return New FieldUserValue With {.LoginName = userName}
        End Function
    End Class

    Public Class Principal
        Inherits ClientObject
        Protected ReadOnly Login As String
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Title As String
        Public ReadOnly Property LoginName As String
        Friend Sub New(context As ClientContext, login As String)
            MyBase.New(context)
            Me.Login = login
        End Sub
        Friend Overrides Sub Refresh(site As SiteData)
            Dim user = site.EnsureUser(If(Login, Context.UserLogin))
            _Id = user.Id
            _Title = user.Title
            _LoginName = user.LoginName
            Dim spUser = TryCast(Me, User)
            If spUser IsNot Nothing Then spUser.Fill(user)
        End Sub
    End Class

    Public Class UserIdInfo
        Public Property NameId As String
    End Class

    Public Class User
        Inherits Principal
        Public ReadOnly Property UserPrincipalName As String
        Public ReadOnly Property Email As String
        Public ReadOnly Property AadObjectId As UserIdInfo
        Friend Sub New(context As ClientContext, login As String)
            MyBase.New(context, login)
        End Sub
        Friend Sub Fill(user As UserData)
            _UserPrincipalName = user.UserPrincipalName
            _Email = user.Email
            _AadObjectId = New UserIdInfo With {.NameId = user.AadObjectId.ToString()}
        End Sub
    End Class

End Namespace

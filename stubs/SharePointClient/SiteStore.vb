' Stand-in for a SharePoint Online site (not the product): lists, fields, items, files, folders, users, groups and
' keyword terms of one site, kept in one JSON file per site under MAXX_SHAREPOINT_STORE (default <temp>/maxx-sharepoint).
' The CSOM replacement (this assembly) and the Web API replacement (stubs/MaxxWebApi) read and write the same files.

Namespace Global.MaxxStubs.SharePoint

    Public Class SiteData
        Public Property Url As String
        Public Property Title As String
        Public Property Lists As New List(Of ListData)
        Public Property Users As New List(Of UserData)
        Public Property Groups As New List(Of GroupData)
        Public Property Terms As New List(Of TermData)

        Public Function FindList(title As String) As ListData
            Return Lists.FirstOrDefault(Function(l) String.Equals(l.Title, title, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetList(title As String) As ListData
            Dim list = FindList(title)
            If list Is Nothing Then Throw New ServerException($"List '{title}' does not exist at site with URL '{Url}'.", "System.ArgumentException")
            Return list
        End Function

        ''' <summary>Server-relative URL of the site, e.g. /sites/maxx.</summary>
        Public ReadOnly Property ServerRelativeUrl As String
            Get
                Return New Uri(Url).AbsolutePath.TrimEnd("/"c)
            End Get
        End Property

        ''' <summary>Creates the list if it is missing; document libraries get the keyword field.</summary>
        Public Function EnsureList(title As String, baseType As Integer, hidden As Boolean) As ListData
            Dim list = FindList(title)
            If list Is Nothing Then
                list = New ListData With {.Id = Guid.NewGuid, .Title = title, .BaseType = baseType, .Hidden = hidden,
                    .Url = If(baseType = Microsoft.SharePoint.Client.BaseType.DocumentLibrary, $"{ServerRelativeUrl}/{title}", $"{ServerRelativeUrl}/Lists/{title}")}
                list.Fields.Add(New FieldData With {.Id = Guid.NewGuid, .InternalName = "Title", .TypeName = "Text"})
                ' Every new document library gets the TaxKeyword field here, whereas in SharePoint
                ' that field exists only where enterprise keywords are turned on.
                If baseType = Microsoft.SharePoint.Client.BaseType.DocumentLibrary Then list.Fields.Add(New FieldData With {.Id = Guid.NewGuid, .InternalName = "TaxKeyword", .TypeName = "TaxonomyFieldTypeMulti"})
                Lists.Add(list)
            End If
            Return list
        End Function

        ''' <summary>Finds a user by login name (claims or plain), e-mail, principal name or display name, adding it when unknown.</summary>
        Public Function EnsureUser(login As String) As UserData
            ' Unlike SharePoint's EnsureUser, which throws when a login cannot be resolved, this
            ' stub accepts any string and adds a new user with a display name taken from the text
            ' before "@".
            Dim upn = login.Split("|"c).Last()
            Dim user = Users.FirstOrDefault(Function(u) String.Equals(u.UserPrincipalName, upn, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(u.Email, upn, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(u.Title, upn, StringComparison.OrdinalIgnoreCase))
            If user Is Nothing Then
                user = New UserData With {.Id = If(Users.Count = 0, 1, Users.Max(Function(u) u.Id) + 1), .UserPrincipalName = upn, .Email = upn,
                    .Title = upn.Split("@"c)(0), .AadObjectId = Guid.NewGuid}
                Users.Add(user)
            End If
            Return user
        End Function

        Public Function UserValue(id As Integer) As FieldUserValue
            Dim user = Users.FirstOrDefault(Function(u) u.Id = id)
            If user Is Nothing Then Return Nothing
            Return New FieldUserValue With {.LookupId = user.Id, .LookupValue = user.Title, .Email = user.Email}
        End Function
    End Class

    Public Class UserData
        Public Property Id As Integer
        Public Property Title As String
        Public Property Email As String
        Public Property UserPrincipalName As String
        Public Property AadObjectId As Guid
        Public ReadOnly Property LoginName As String
            Get
                Return "i:0#.f|membership|" & UserPrincipalName
            End Get
        End Property
    End Class

    Public Class GroupData
        Public Property ObjectId As Guid
        Public Property Name As String
        Public Property Members As New List(Of Guid)
    End Class

    Public Class TermData
        Public Property Id As Guid
        Public Property Name As String
    End Class

    Public Class FieldData
        Public Property Id As Guid
        Public Property InternalName As String
        Public Property TypeName As String
        Public Property LookupList As String
        Public Property ShowField As String
        ''' <summary>Internal name of the lookup field whose items this read-only projection shows.</summary>
        Public Property FieldRef As String
        Public Property Choices As New List(Of String)
        Public Property DefaultValue As String
        Public Property EnforceUniqueValues As Boolean
    End Class

    Public Class ListData
        Public Property Id As Guid
        Public Property Title As String
        Public Property BaseType As Integer
        Public Property Hidden As Boolean
        Public Property Url As String
        Public Property Fields As New List(Of FieldData)
        Public Property Items As New List(Of ItemData)
        Public Property LastItemId As Integer

        Public Function FindField(name As String) As FieldData
            Return Fields.FirstOrDefault(Function(f) String.Equals(f.InternalName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property LiveItems As IEnumerable(Of ItemData)
            Get
                Return Items.Where(Function(i) Not i.Recycled)
            End Get
        End Property

        Public Function FindItem(id As Integer) As ItemData
            Return LiveItems.FirstOrDefault(Function(i) i.Id = id)
        End Function

        Public Function GetItem(id As Integer) As ItemData
            Dim item = FindItem(id)
            If item Is Nothing Then Throw New ServerException("Item does not exist. It may have been deleted by another user.", "Microsoft.SharePoint.SPException")
            Return item
        End Function

        Public Function FindFile(serverRelativeUrl As String) As ItemData
            Return LiveItems.FirstOrDefault(Function(i) String.Equals(i.Path, serverRelativeUrl.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Adds an item (file, folder or plain list item) under the folder dir.</summary>
        Public Function NewItem(dir As String, leaf As String, isFolder As Boolean, author As Integer) As ItemData
            LastItemId += 1
            Dim item As New ItemData With {.Id = LastItemId, .UniqueId = Guid.NewGuid, .Dir = If(dir, Url), .Leaf = leaf, .IsFolder = isFolder,
                .Created = Date.UtcNow, .Modified = Date.UtcNow, .AuthorId = author, .EditorId = author, .ContentVersion = 0, .Version = 1}
            If leaf Is Nothing Then item.Leaf = $"{item.Id}_.000"
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class ItemData
        Public Property Id As Integer
        Public Property UniqueId As Guid
        Public Property Dir As String
        Public Property Leaf As String
        Public Property IsFolder As Boolean
        Public Property Size As Long
        Public Property Created As Date
        Public Property Modified As Date
        Public Property AuthorId As Integer
        Public Property EditorId As Integer
        Public Property ContentVersion As Integer
        ''' <summary>DocConcurrencyNumber: grows with every change of the item.</summary>
        Public Property Version As Integer
        Public Property Recycled As Boolean
        ''' <summary>Users (principal names) who may only read this item; everybody else may edit.</summary>
        Public Property ReadOnlyUsers As New List(Of String)
        Public Property Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        <JsonIgnore>
        Public ReadOnly Property Path As String
            Get
                Return $"{Dir}/{Leaf}"
            End Get
        End Property

        Public Function Raw(name As String) As Object
            Dim value As Object = Nothing
            If Not Values.TryGetValue(name, value) Then Return Nothing
            Dim token = TryCast(value, JToken)
            If token IsNot Nothing Then
                If token.Type = JTokenType.Array Then Return token.Select(Function(t) CType(t, JValue).Value).ToList()
                Return CType(token, JValue).Value
            End If
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Opens a site's data under a cross-process lock, runs the work and writes the data back unless the work throws.
    ''' </summary>
    Public NotInheritable Class SiteStore
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Folder As String
            Get
                Return If(Environment.GetEnvironmentVariable("MAXX_SHAREPOINT_STORE"), IO.Path.Combine(IO.Path.GetTempPath(), "maxx-sharepoint"))
            End Get
        End Property

        Private Shared Function KeyOf(siteUrl As String) As String
            Return Regex.Replace(siteUrl.ToLowerInvariant().TrimEnd("/"c), "[^a-z0-9]+", "_")
        End Function

        Private Shared Function FilePath(siteUrl As String, uniqueId As Guid) As String
            Return IO.Path.Combine(Folder, KeyOf(siteUrl) & ".files", uniqueId.ToString("N"))
        End Function

        Public Shared Function ReadContent(site As SiteData, item As ItemData) As Byte()
            Dim path = FilePath(site.Url, item.UniqueId)
            Return If(IO.File.Exists(path), IO.File.ReadAllBytes(path), New Byte() {})
        End Function

        Public Shared Sub WriteContent(site As SiteData, item As ItemData, content As Byte())
            Dim path = FilePath(site.Url, item.UniqueId)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            IO.File.WriteAllBytes(path, content)
            item.Size = content.Length
        End Sub

        Public Shared Function Run(Of T)(siteUrl As String, work As Func(Of SiteData, T)) As T
            Directory.CreateDirectory(Folder)
            Dim path = IO.Path.Combine(Folder, KeyOf(siteUrl) & ".json")
            Dim lockPath = path & ".lock"
            Dim waited = 0
            Dim lockStream As FileStream = Nothing
            Do
                Try
                    lockStream = New FileStream(lockPath, FileMode.CreateNew, FileAccess.Write, FileShare.Delete)
                Catch ex As IOException
                    ' A lock older than ten seconds was left by a process that ended.
                    waited += 1
                    If waited Mod 200 = 0 AndAlso IO.File.Exists(lockPath) AndAlso IO.File.GetLastWriteTimeUtc(lockPath) < Date.UtcNow.AddSeconds(-10) Then IO.File.Delete(lockPath)
                    Threading.Thread.Sleep(5)
                End Try
            Loop While lockStream Is Nothing
            Try
                Dim site As SiteData
                If IO.File.Exists(path) Then
                    site = JsonConvert.DeserializeObject(Of SiteData)(IO.File.ReadAllText(path))
                Else
                    site = New SiteData With {.Url = siteUrl.TrimEnd("/"c), .Title = siteUrl.TrimEnd("/"c).Split("/"c).Last()}
                End If
                Dim result = work(site)
                IO.File.WriteAllText(path, JsonConvert.SerializeObject(site))
                Return result
            Finally
                ' Deleted while still held, so no other holder's lock file is ever removed.
                IO.File.Delete(lockPath)
                lockStream.Dispose()
            End Try
        End Function

#Region "Values"
        Private Shared Function Ids(raw As Object) As List(Of Integer)
            If raw Is Nothing Then Return New List(Of Integer)
            If TypeOf raw Is String Then Return New List(Of Integer) From {CInt(raw)}
            Dim many = TryCast(raw, IEnumerable)
            If many Is Nothing Then Return New List(Of Integer) From {CInt(raw)}
            Return many.Cast(Of Object).Select(Function(o) CInt(o)).ToList()
        End Function

        ''' <summary>The value a lookup shows for the foreign item id: ID, Title or a custom column.</summary>
        Private Shared Function ShowValue(site As SiteData, listTitle As String, showField As String, id As Integer) As String
            If String.Equals(showField, "ID", StringComparison.OrdinalIgnoreCase) Then Return id.ToString(CultureInfo.InvariantCulture)
            Dim list = site.FindList(listTitle)
            Dim item = list?.FindItem(id)
            If item Is Nothing Then Return Nothing
            Return Convert.ToString(GetValue(site, list, item, showField), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Lookups(site As SiteData, field As FieldData, idList As List(Of Integer)) As FieldLookupValue()
            Return idList.Select(Function(id) New FieldLookupValue With {.LookupId = id, .LookupValue = ShowValue(site, field.LookupList, field.ShowField, id)}).ToArray()
        End Function

        ''' <summary>The value of a field or system column as the client library hands it out.</summary>
        Public Shared Function GetValue(site As SiteData, list As ListData, item As ItemData, name As String) As Object
            Select Case name
                Case "ID" : Return item.Id
                Case "UniqueId", "GUID" : Return item.UniqueId
                Case "Created" : Return item.Created
                Case "Modified" : Return item.Modified
                Case "Author" : Return site.UserValue(item.AuthorId)
                Case "Editor" : Return site.UserValue(item.EditorId)
                Case "FileRef" : Return item.Path
                Case "FileLeafRef" : Return item.Leaf
                Case "FileDirRef" : Return item.Dir
                Case "FSObjType" : Return If(item.IsFolder, 1, 0)
                Case "File_x0020_Size" : Return item.Size
                Case "File_x0020_Type" : Return IO.Path.GetExtension(item.Leaf).TrimStart("."c)
                Case "ContentVersion" : Return item.ContentVersion
                Case "DocConcurrencyNumber", "owshiddenversion" : Return item.Version
                ' This counts every live item, files included, directly inside the folder, while
                ' SharePoint's FolderChildCount counts only subfolders and leaves files to
                ' ItemChildCount.
                Case "FolderChildCount" : Return list.LiveItems.Count(Function(i) String.Equals(i.Dir, item.Path, StringComparison.OrdinalIgnoreCase))
            End Select
            Dim field = list.FindField(name)
            ' An unknown name gives the stored value or null here, where the client library throws
            ' for a field it has not loaded.
            If field Is Nothing Then Return item.Raw(name)
            If field.FieldRef IsNot Nothing Then
                Dim projected = Lookups(site, field, Ids(item.Raw(field.FieldRef)))
                Return If(field.TypeName = "LookupMulti", projected, projected.FirstOrDefault())
            End If
            Dim raw = item.Raw(field.InternalName)
            If raw Is Nothing Then Return Nothing
            Select Case field.TypeName
                Case "Lookup" : Return Lookups(site, field, Ids(raw)).FirstOrDefault()
                Case "LookupMulti" : Return Lookups(site, field, Ids(raw))
                Case "User" : Return site.UserValue(Ids(raw).First())
                Case "Integer", "Counter" : Return CInt(raw)
                Case "Number", "Currency" : Return CDbl(raw)
                Case "Boolean" : Return CBool(raw)
                Case "DateTime" : Return CDate(raw)
                Case "TaxonomyFieldTypeMulti"
                    Return New TaxonomyFieldValueCollection(DirectCast(raw, IEnumerable).Cast(Of Object).Select(Function(o) o.ToString()))
                Case Else : Return raw.ToString()
            End Select
        End Function

        ''' <summary>Stores a value written through ListItem(name) = value.</summary>
        Public Shared Sub SetValue(site As SiteData, list As ListData, item As ItemData, name As String, value As Object)
            Dim field = list.FindField(name)
            If String.Equals(name, "FileLeafRef", StringComparison.OrdinalIgnoreCase) Then
                item.Leaf = value.ToString()
                Return
            End If
            If field IsNot Nothing AndAlso field.FieldRef IsNot Nothing Then Return
            If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso field IsNot Nothing AndAlso field.TypeName <> "Text") Then
                item.Values.Remove(name)
                Return
            End If
            Dim stored As Object = value
            Select Case field?.TypeName
                Case "Lookup", "LookupMulti"
                    Dim many = TryCast(value, IEnumerable(Of FieldLookupValue))
                    Dim one = TryCast(value, FieldLookupValue)
                    stored = If(many IsNot Nothing, many.Select(Function(v) v.LookupId).ToList(), If(one IsNot Nothing, New List(Of Integer) From {one.LookupId}, Ids(value)))
                Case "User"
                    Dim user = TryCast(value, FieldUserValue)
                    If user IsNot Nothing Then
                        stored = If(user.LoginName IsNot Nothing, site.EnsureUser(user.LoginName).Id, user.LookupId)
                    ElseIf TypeOf value Is String AndAlso Not IsNumeric(value) Then
                        stored = site.EnsureUser(CStr(value)).Id
                    Else
                        stored = CInt(value)
                    End If
                Case "TaxonomyFieldTypeMulti"
                    stored = DirectCast(value, TaxonomyFieldValueCollection).Select(Function(v) $"{v.Label}|{v.TermGuid}").ToList()
                Case "Integer" : stored = CInt(value)
                Case "Number", "Currency" : stored = CDbl(value)
                Case "Boolean" : stored = CBool(value)
                Case "DateTime" : stored = CDate(value)
                Case "Text", "Note", "Choice" : stored = value.ToString()
            End Select
            If field IsNot Nothing AndAlso field.EnforceUniqueValues AndAlso
                list.LiveItems.Any(Function(i) i.Id <> item.Id AndAlso Equals(Convert.ToString(i.Raw(name), CultureInfo.InvariantCulture), Convert.ToString(stored, CultureInfo.InvariantCulture))) Then
                Throw New ServerException($"The list item could not be added or updated because duplicate values were found in the following field(s) in the list: [{name}].", "Microsoft.SharePoint.SPDuplicateValuesFoundException")
            End If
            item.Values(name) = stored
        End Sub
#End Region

#Region "CAML"
        ''' <summary>Texts, numbers or dates that a CAML comparison sees for the field; several for multi-value fields.</summary>
        Friend Shared Function Comparables(site As SiteData, list As ListData, item As ItemData, name As String) As List(Of Object)
            Dim value = GetValue(site, list, item, name)
            Dim result As New List(Of Object)
            If value Is Nothing Then Return result
            Dim lookups = TryCast(value, FieldLookupValue())
            If lookups IsNot Nothing Then
                result.AddRange(lookups.Select(Function(v) CObj(v.LookupValue)))
            ElseIf TypeOf value Is FieldLookupValue Then
                result.Add(DirectCast(value, FieldLookupValue).LookupValue)
            ElseIf TypeOf value Is TaxonomyFieldValueCollection Then
                result.AddRange(DirectCast(value, TaxonomyFieldValueCollection).Select(Function(v) CObj(v.Label)))
            ElseIf TypeOf value Is Boolean Then
                result.Add(If(CBool(value), "1", "0"))
            ElseIf Not (TypeOf value Is String AndAlso CStr(value) = "") Then
                result.Add(value)
            End If
            Return result
        End Function

        Private Shared Function Compare(itemValue As Object, text As String, typeName As String, dateOnly As Boolean) As Integer?
            If TypeOf itemValue Is Date Then
                Dim other As Date
                If Not Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, other) Then Return Nothing
                Dim mine = CDate(itemValue)
                If dateOnly Then Return mine.Date.CompareTo(other.Date)
                Return mine.CompareTo(other)
            End If
            Dim number As Double
            If (IsNumeric(itemValue) AndAlso Not TypeOf itemValue Is String OrElse typeName = "Integer" OrElse typeName = "Counter" OrElse typeName = "Number") AndAlso
                IsNumeric(itemValue) AndAlso Double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, number) Then
                Return Convert.ToDouble(itemValue, CultureInfo.InvariantCulture).CompareTo(number)
            End If
            Return String.Compare(Convert.ToString(itemValue, CultureInfo.InvariantCulture), text, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Matches(site As SiteData, list As ListData, item As ItemData, e As XElement) As Boolean
            Select Case e.Name.LocalName
                Case "And" : Return e.Elements().All(Function(c) Matches(site, list, item, c))
                Case "Or" : Return e.Elements().Any(Function(c) Matches(site, list, item, c))
            End Select
            Dim name = e.Element("FieldRef").Attribute("Name").Value
            Dim values = Comparables(site, list, item, name)
            If e.Name.LocalName = "IsNull" Then Return values.Count = 0
            If e.Name.LocalName = "IsNotNull" Then Return values.Count > 0
            Dim valueElement = e.Element("Value")
            Dim text = valueElement.Value
            Dim typeName = valueElement.Attribute("Type")?.Value
            Dim dateOnly = Not String.Equals(valueElement.Attribute("IncludeTimeValue")?.Value, "TRUE", StringComparison.OrdinalIgnoreCase)
            Dim test As Func(Of Object, Boolean)
            Select Case e.Name.LocalName
                Case "Eq" : test = Function(v) Compare(v, text, typeName, dateOnly) = 0
                Case "Neq" : Return Not values.Any(Function(v) Compare(v, text, typeName, dateOnly) = 0)
                Case "Gt" : test = Function(v) Compare(v, text, typeName, dateOnly) > 0
                Case "Geq" : test = Function(v) Compare(v, text, typeName, dateOnly) >= 0
                Case "Lt" : test = Function(v) Compare(v, text, typeName, dateOnly) < 0
                Case "Leq" : test = Function(v) Compare(v, text, typeName, dateOnly) <= 0
                Case "BeginsWith" : test = Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).StartsWith(text, StringComparison.OrdinalIgnoreCase)
                Case "Contains" : test = Function(v) Convert.ToString(v, CultureInfo.InvariantCulture).IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
                Case Else
                    ' CAML elements such as In, Includes, Membership and DateRangesOverlap, which
                    ' SharePoint accepts, end here as an error.
                    Throw New ServerException($"Unsupported query element '{e.Name.LocalName}'.", "Microsoft.SharePoint.SPException")
            End Select
            Return values.Any(test)
        End Function

        Private Class SortKey
            Implements IComparer(Of Object)
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                If x Is Nothing OrElse y Is Nothing Then Return If(x Is Nothing, If(y Is Nothing, 0, -1), 1)
                If TypeOf x Is String OrElse TypeOf y Is String Then Return String.Compare(x.ToString(), y.ToString(), StringComparison.OrdinalIgnoreCase)
                Return DirectCast(x, IComparable).CompareTo(y)
            End Function
        End Class

        ''' <summary>
        ''' Runs a CAML view (Scope, Where, OrderBy, RowLimit) on a list, from the folder and the paging position given.
        ''' The position's PagingInfo is the count of rows already returned.
        ''' </summary>
        Public Shared Function Query(site As SiteData, list As ListData, viewXml As String, folder As String, pagingInfo As String, ByRef nextPagingInfo As String) As List(Of ItemData)
            Dim view = XElement.Parse(If(String.IsNullOrEmpty(viewXml), "<View/>", viewXml))
            If view.Name.LocalName <> "View" Then view = New XElement("View", view)
            Dim root = If(String.IsNullOrEmpty(folder), list.Url, folder).TrimEnd("/"c)
            Dim scope = If(view.Attribute("Scope")?.Value, "")
            Dim recursive = scope.StartsWith("Recursive", StringComparison.OrdinalIgnoreCase)
            Dim items = list.LiveItems.Where(Function(i) If(recursive, i.Dir.Equals(root, StringComparison.OrdinalIgnoreCase) OrElse i.Dir.StartsWith(root & "/", StringComparison.OrdinalIgnoreCase),
                                                                   i.Dir.Equals(root, StringComparison.OrdinalIgnoreCase)))
            If scope.Equals("FilesOnly", StringComparison.OrdinalIgnoreCase) OrElse scope.Equals("Recursive", StringComparison.OrdinalIgnoreCase) Then items = items.Where(Function(i) Not i.IsFolder)
            Dim condition = view.Element("Query")?.Element("Where")?.Elements().FirstOrDefault()
            If condition IsNot Nothing Then items = items.Where(Function(i) Matches(site, list, i, condition)).ToList()
            Dim ordered As IOrderedEnumerable(Of ItemData) = items.OrderBy(Function(i) 0)
            For Each fieldRef In If(view.Element("Query")?.Element("OrderBy")?.Elements("FieldRef"), Enumerable.Empty(Of XElement))
                Dim name = fieldRef.Attribute("Name").Value
                Dim key As Func(Of ItemData, Object) = Function(i) Comparables(site, list, i, name).FirstOrDefault()
                If String.Equals(fieldRef.Attribute("Ascending")?.Value, "False", StringComparison.OrdinalIgnoreCase) Then
                    ordered = ordered.ThenByDescending(key, New SortKey)
                Else
                    ordered = ordered.ThenBy(key, New SortKey)
                End If
            Next
            Dim all = ordered.ThenBy(Function(i) i.Id).ToList()
            ' A paging string in SharePoint's own format, such as Paged=TRUE&p_ID=12, makes
            ' Integer.Parse throw, since this stub expects a plain row count.
            Dim skip = If(String.IsNullOrEmpty(pagingInfo), 0, Integer.Parse(pagingInfo, CultureInfo.InvariantCulture))
            Dim limitText = view.Element("RowLimit")?.Value
            Dim page = all.Skip(skip).Take(If(limitText Is Nothing, Integer.MaxValue, Integer.Parse(limitText, CultureInfo.InvariantCulture))).ToList()
            nextPagingInfo = If(skip + page.Count < all.Count, (skip + page.Count).ToString(CultureInfo.InvariantCulture), Nothing)
            Return page
        End Function
#End Region

    End Class

End Namespace

' The endpoints of the Maxx Web API stand-in. SharePoint data is read and written through the business logic's own list classes
' (signed in on the token path) or straight in the shared site store; the service's own data (sync log, read
' states, chosen user groups) lies beside the site's file in the same store folder.

Public Class ServiceData
    Public Property SyncLog As New List(Of SyncLogItem)
    Public Property ReadStates As New Dictionary(Of Guid, List(Of DocumentReadState))
    Public Property SelectedGroups As New List(Of Guid)
End Class

Public Module Endpoints

    Public ReadOnly NoContent As New Object
    Public ReadOnly NotFound As New Object

    Private ReadOnly ConvertibleFormats As String() = {".pdf", ".txt", ".csv", ".log", ".xml"}

    Private Function Refuse() As Object
        Throw New ServiceException("LicenseException", "Die Lizenz ist ungültig.")
    End Function

    Private Function WithService(Of T)(siteUrl As String, work As Func(Of ServiceData, SiteData, T)) As T
        Return SiteStore.Run(siteUrl, Function(site)
                                          Dim path = IO.Path.Combine(SiteStore.Folder, Text.RegularExpressions.Regex.Replace(siteUrl.ToLowerInvariant().TrimEnd("/"c), "[^a-z0-9]+", "_") & ".webapi.json")
                                          Dim data = If(File.Exists(path), JsonConvert.DeserializeObject(Of ServiceData)(File.ReadAllText(path)), New ServiceData)
                                          Dim result = work(data, site)
                                          File.WriteAllText(path, JsonConvert.SerializeObject(data))
                                          Return result
                                      End Function)
    End Function

    Private Sub Log(siteUrl As String, action As SyncAction, title As String)
        WithService(siteUrl, Function(data, site)
                                 data.SyncLog.Add(New SyncLogItem With {.Id = If(data.SyncLog.Count = 0, 1, data.SyncLog.Max(Function(i) i.Id) + 1), .Action = action, .Title = title})
                                 Return True
                             End Function)
    End Sub

    Private Function SignInAsync(r As Request) As Task(Of ClientContext)
        Return ClientContext.CreateClientContextAsync(r.SiteUrl, Function() Task.FromResult("maxx-webapi"))
    End Function

    ''' <summary>Ids of the list items in listTitle whose column has one of the values.</summary>
    Private Function ItemIds(site As SiteData, listTitle As String, ParamArray columnValues As Tuple(Of String, Integer?)()) As List(Of Integer)
        Dim list = site.GetList(listTitle)
        Return list.LiveItems.Where(Function(i) columnValues.Any(Function(c) c.Item2.HasValue AndAlso Equals(SiteStore.GetValue(site, list, i, c.Item1), c.Item2.Value))).Select(Function(i) i.Id).ToList()
    End Function

    ''' <summary>Whether any file of the library refers to one of the ids through the lookup column (a file without the link refers to nothing).</summary>
    Private Function DocumentsRefer(site As SiteData, libraryName As String, column As String, ids As List(Of Integer)) As Boolean
        Dim library = site.GetList(libraryName)
        Return library.LiveItems.Any(Function(i) Not i.IsFolder AndAlso
            If(TryCast(SiteStore.GetValue(site, library, i, column), Microsoft.SharePoint.Client.FieldLookupValue())?.Any(Function(v) ids.Contains(v.LookupId)), False))
    End Function

    Public Async Function AnswerAsync(r As Request) As Task(Of Object)
        Select Case r.Route
            Case "License/GetLicenseInfo", "Connection/Connect", "Connection/Disconnect", "Connection/CheckAvailability",
                 "User/GetUsers", "User/StoreUsers", "User/CheckUser", "Management/GetKeyDocumentViewer"
                Return Refuse()

            Case "Management/GetDocumentLibraryNames"
                Return SiteStore.Run(r.SiteUrl, Function(s) s.Lists.Where(Function(l) l.BaseType = Microsoft.SharePoint.Client.BaseType.DocumentLibrary AndAlso Not l.Hidden).Select(Function(l) l.Title).ToList())
            Case "Management/GetDocumentLibraryRootFolderNames"
                Return SiteStore.Run(r.SiteUrl, Function(s)
                                                    Dim library = s.GetList(r.Q("documentLibraryName"))
                                                    Return library.LiveItems.Where(Function(i) i.IsFolder AndAlso i.Dir = library.Url).Select(Function(i) i.Leaf).OrderBy(Function(n) n).ToList()
                                                End Function)
            Case "Management/ApplicationConnectionTest"
                Await SignInAsync(r)
                Return NoContent
            Case "Management/SiteSetup"
                Dim setup = r.Read(Of SiteSetup)()
                Await ProvisionAsync(r, setup.DocumentLibraryName)
                If setup.RootFolderNames IsNot Nothing AndAlso setup.RootFolderNames.Any() Then
                    Dim library = Await DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(Await SignInAsync(r), setup.DocumentLibraryName))
                    For Each name In setup.RootFolderNames
                        Dim folder = library.CreateFolder()
                        folder.Name = name
                        Await folder.ExecuteUpdateAsync()
                    Next
                End If
                Return New SiteSetupResult With {.DocumentLibraryName = setup.DocumentLibraryName}
            Case "Management/CheckSiteUpgrade"
                Dim upgrade = r.Read(Of SiteUpgrade)()
                Await ProvisionAsync(r, upgrade.DocumentLibraryName)
                Return New SiteUpgradeResult With {.DocumentLibraryName = upgrade.DocumentLibraryName}
            Case "Management/ProgramDataExists"
                Return SiteStore.Run(r.SiteUrl, Function(s) {KontaktListDefinition.ListeNameKontakte, ProduktListDefinition.ListeNameProdukte, BelegListDefinition.ListeNameBelege}.Any(Function(t) s.FindList(t)?.LiveItems.Any()))
            Case "Management/GetCountSyncLogItems"
                Return WithService(r.SiteUrl, Function(d, s) d.SyncLog.Where(Function(i) i.State <> SyncLogState.Deleted).Count())
            Case "Management/GetSyncLogItems"
                Return WithService(r.SiteUrl, Function(d, s) d.SyncLog.Where(Function(i) i.State <> SyncLogState.Deleted).OrderBy(Function(i) i.Id).ToList())
            Case "Management/UpdateSyncLogItemsState"
                Return WithService(r.SiteUrl, Function(d, s)
                                                  For Each item In d.SyncLog.Where(Function(i) i.Id >= r.QInt("idFrom") AndAlso i.Id <= r.QInt("idTo"))
                                                      item.State = CType(r.QInt("state"), SyncLogState)
                                                  Next
                                                  Return NoContent
                                              End Function)

            Case "Document/GetConversionAvailable"
                Return r.Q("targetFormat")?.TrimStart("."c).ToLowerInvariant() = "pdf" AndAlso ConvertibleFormats.Contains(If(r.Q("sourceFormat"), "").ToLowerInvariant())
            Case "Document/ConvertContent"
                Return Convert(r, r.Read(Of ConvertDocumentContentRequestData)())
            Case "Document/GetDocumentReadStates"
                Return WithService(r.SiteUrl, Function(d, s) If(d.ReadStates.ContainsKey(Guid.Parse(r.Q("userId"))), d.ReadStates(Guid.Parse(r.Q("userId"))), New List(Of DocumentReadState)))
            Case "Document/StoreDocumentReadStates", "Document/UpdateDocumentReadStates", "Document/RemoveDocumentReadStates"
                Return WithService(r.SiteUrl, Function(d, s) StoreReadStates(d, r))

            Case "User/GetUserInfos"
                Return SiteStore.Run(r.SiteUrl, Function(s) s.Users.Select(Function(u) New DataContracts.UserInfo With {.ObjectId = u.AadObjectId, .DisplayName = u.Title, .LoginName = u.LoginName, .UserPrincipalName = u.UserPrincipalName}).ToList())
            Case "User/GetUserMemberOf"
                Return SiteStore.Run(r.SiteUrl, Function(s) s.Groups.Where(Function(g) g.Members.Contains(Guid.Parse(r.Q("userId")))).Select(Function(g) g.ObjectId).ToList())
            Case "User/GetUserPermissions"
                Return Await DocumentLibrary.GetUserPermissions(Await SignInAsync(r), r.Q("documentLibraryName"), r.Q("userName"))
            Case "User/GetUserGroupInfos", "User/GetSelectedUserGroupInfos"
                Return WithService(r.SiteUrl, Function(d, s) s.Groups.Select(Function(g) New UserGroupInfo With {.ObjectId = g.ObjectId, .Name = g.Name, .Selected = d.SelectedGroups.Contains(g.ObjectId)}).
                                                   Where(Function(g) g.Selected OrElse r.Route.EndsWith("GetUserGroupInfos")).ToList())
            Case "User/StoreUserGroups"
                Return WithService(r.SiteUrl, Function(d, s)
                                                  d.SelectedGroups = r.Read(Of List(Of Guid))()
                                                  Return NoContent
                                              End Function)

            Case "Taxonomy/GetKeywords"
                Return Await KeywordManager.GetKeywordsAsync(Await SignInAsync(r))
            Case "Taxonomy/StoreKeywords"
                Dim data = r.Read(Of StoreKeywordsRequestData)()
                Dim manager = Await KeywordManager.CreateKeywordManagerAsync(Await SignInAsync(r))
                For Each keyword In If(data.ModifiedKeywords, {})
                    manager.UpdateItem(keyword.TermGuid, keyword.Name)
                Next
                For Each name In If(data.NewKeywords, {})
                    manager.AddItem(name)
                Next
                For Each id In If(data.DeleteKeywords, {})
                    manager.DeleteItem(id)
                Next
                Await manager.UpdateItemsAsync()
                Return NoContent
        End Select
        Return Await MasterDataAsync(r)
    End Function

    ''' <summary>Kontakt, Produkt and Beleg: the host's master data mirrored into the site's hidden lists.</summary>
    Private Async Function MasterDataAsync(r As Request) As Task(Of Object)
        Select Case r.Route
            Case "Kontakt/UpdateKontaktInfoV2"
                Dim info = r.Read(Of KontaktInfo)()
                Dim kontakte = Await KontaktLibrary.CreateKontaktLibraryAsync(Await SignInAsync(r))
                Await kontakte.UpdateListItemAsync(Await kontakte.GetOrCreateListItemAsync(info), info)
                Log(r.SiteUrl, SyncAction.UpdateKontaktItem, info.Title)
            Case "Kontakt/GetKontaktInfo"
                Dim kontakte = Await KontaktLibrary.CreateKontaktLibraryAsync(Await SignInAsync(r))
                Dim item = Await kontakte.GetListItemAsync(r.QInt("worxxKontaktId"), r.QInt("faktAdressenId"))
                Return If(item Is Nothing, Nothing, KontaktLibrary.ToKontaktInfo(item))
            Case "Kontakt/MergeKontakt"
                Dim data = r.Read(Of MergeKontaktRequestData)()
                SiteStore.Run(r.SiteUrl, Function(s) Merge(s, data))
            Case "Kontakt/GetKontaktDocumentsExists"
                Return SiteStore.Run(r.SiteUrl, Function(s) DocumentsRefer(s, r.Q("documentLibraryName"), "maxx_Kontakt",
                    ItemIds(s, KontaktListDefinition.ListeNameKontakte, Tuple.Create("maxx_worxxKontaktId", r.QInt("worxxKontaktId")), Tuple.Create("maxx_faktAdressenId", r.QInt("faktAdressenId")))))
            Case "Kontakt/UpdateOrDeleteKontaktInfo"
                Dim kontakte = Await KontaktLibrary.CreateKontaktLibraryAsync(Await SignInAsync(r))
                Dim item = Await kontakte.GetListItemAsync(r.QInt("deleteWorxxKontaktId"), r.QInt("deleteFaktAdressenId"))
                If item IsNot Nothing Then
                    Await kontakte.UpdateOrDeleteListItemAsync(item, r.QInt("deleteWorxxKontaktId"), r.QInt("deleteFaktAdressenId"))
                    Log(r.SiteUrl, SyncAction.DeleteKontaktItem, item.Title)
                End If

            Case "Produkt/UpdateProduktInfo"
                Dim info = r.Read(Of ProduktInfo)()
                Dim produkte = Await ProduktLibrary.CreateProduktLibraryAsync(Await SignInAsync(r))
                Await produkte.UpdateListItemAsync(Await produkte.GetOrCreateListItemAsync(info), info)
            Case "Produkt/GetProduktDocumentsExists"
                Return SiteStore.Run(r.SiteUrl, Function(s) DocumentsRefer(s, r.Q("documentLibraryName"), "maxx_Produkt",
                    ItemIds(s, ProduktListDefinition.ListeNameProdukte, Tuple.Create("maxx_worxxProduktId", r.QInt("worxxProduktId")), Tuple.Create("maxx_faktArtikelId", r.QInt("faktArtikelId")))))
            Case "Produkt/UpdateOrDeleteProduktInfo"
                Dim produkte = Await ProduktLibrary.CreateProduktLibraryAsync(Await SignInAsync(r))
                Dim item = Await produkte.GetListItemAsync(r.QInt("deleteWorxxProduktId"), r.QInt("deleteFaktArtikelId"))
                If item IsNot Nothing Then Await produkte.UpdateOrDeleteListItemAsync(item, r.QInt("deleteWorxxProduktId"), r.QInt("deleteFaktArtikelId"))

            Case "Beleg/UpdateBelegkreisInfos"
                Dim kreise = Await BelegkreisLibrary.CreateBelegkreisLibraryAsync(New BelegkreisListDefinition(Await SignInAsync(r)))
                Await kreise.UpdateBelegkreiseAsync(r.Read(Of List(Of BelegkreisInfo))())
            Case "Beleg/UpdateBelegartInfos"
                Dim arten = Await BelegartLibrary.CreateBelegartLibraryAsync(New BelegartListDefinition(Await SignInAsync(r)))
                Await arten.UpdateBelegartenAsync(r.Read(Of List(Of BelegartInfo))())
            Case "Beleg/UpdateBelegInfo"
                Dim info = r.Read(Of BelegInfo)()
                Dim belege = Await BelegLibrary.CreateBelegLibraryAsync(Await SignInAsync(r))
                Await belege.UpdateListItemAsync(Await belege.GetOrCreateListItemAsync(info), info)
            Case "Beleg/UpdateTitleWorxxBelege"
                Dim belege = Await BelegLibrary.CreateBelegLibraryAsync(Await SignInAsync(r))
                Await belege.UpdateTitleWorxxBelegeAsync(r.Read(Of Dictionary(Of Integer, String))())
            Case "Beleg/GetBelegeDocumentsExists"
                Dim data = r.Read(Of GetBelegeDocumentsExistsRequestData)()
                Return SiteStore.Run(r.SiteUrl, Function(s) DocumentsRefer(s, data.DocumentLibraryName, "maxx_Beleg",
                    ItemIds(s, BelegListDefinition.ListeNameBelege, data.WorxxBelegIds.Select(Function(id) Tuple.Create("maxx_worxxBelegId", CType(id, Integer?))).ToArray())))
            Case Else
                Return NotFound
        End Select
        Return NoContent
    End Function

    ''' <summary>Documents of the source contact go to the target contact; the source contact is removed.</summary>
    Private Function Merge(site As SiteData, data As MergeKontaktRequestData) As Boolean
        Dim kontakte = site.GetList(KontaktListDefinition.ListeNameKontakte)
        Dim find = Function(k As KontaktInfo) ItemIds(site, kontakte.Title, Tuple.Create("maxx_worxxKontaktId", k.WorxxKontaktId), Tuple.Create("maxx_faktAdressenId", k.FaktAdressenId)).FirstOrDefault()
        Dim source = find(data.SourceKontakt), target = find(data.TargetKontakt)
        If source = 0 OrElse target = 0 Then Throw New ServiceException("ArgumentException", "Kontakt nicht gefunden.")
        Dim library = site.GetList(data.DocumentLibraryName)
        For Each doc In library.LiveItems.ToList()
            Dim ids = (If(TryCast(SiteStore.GetValue(site, library, doc, "maxx_Kontakt"), Microsoft.SharePoint.Client.FieldLookupValue()), {})).Select(Function(v) v.LookupId).ToList()
            If Not ids.Contains(source) Then Continue For
            SiteStore.SetValue(site, library, doc, "maxx_Kontakt", ids.Select(Function(id) If(id = source, target, id)).Distinct().ToList())
            doc.Version += 1
        Next
        kontakte.Items.Remove(kontakte.GetItem(source))
        Return True
    End Function

    Private Function StoreReadStates(data As ServiceData, r As Request) As Object
        Dim userId = Guid.Parse(r.Q("userId"))
        If Not data.ReadStates.ContainsKey(userId) Then data.ReadStates(userId) = New List(Of DocumentReadState)
        Dim states = data.ReadStates(userId)
        Select Case r.Route
            Case "Document/StoreDocumentReadStates"
                For Each state In r.Read(Of List(Of DocumentReadState))()
                    states.RemoveAll(Function(s) s.DocumentUniqueId = state.DocumentUniqueId)
                    states.Add(state)
                Next
            Case "Document/UpdateDocumentReadStates"
                Dim unread = Boolean.Parse(r.Q("isUnread"))
                For Each id In r.Read(Of List(Of Guid))()
                    Dim state = states.FirstOrDefault(Function(s) s.DocumentUniqueId = id)
                    If state Is Nothing Then
                        state = New DocumentReadState With {.DocumentUniqueId = id}
                        states.Add(state)
                    End If
                    state.IsUnread = unread
                Next
            Case Else
                Dim ids = r.Read(Of List(Of Guid))()
                states.RemoveAll(Function(s) ids.Contains(s.DocumentUniqueId))
        End Select
        Return NoContent
    End Function

    ''' <summary>Creates or completes the document library and the hidden lists from the business logic's list definitions.</summary>
    Private Async Function ProvisionAsync(r As Request, libraryName As String) As Task
        Dim client = Await SignInAsync(r)
        Dim definitions As ListDefinitionBase() = {New KontaktListDefinition(client), New ProduktListDefinition(client), New BelegkreisListDefinition(client),
            New BelegartListDefinition(client), New BelegListDefinition(client), New DocumentLibraryDefinition(client, libraryName)}
        SiteStore.Run(r.SiteUrl, Function(site)
                                     For Each definition In definitions
                                         Dim list = site.EnsureList(definition.Title, If(definition.ListType = ListType.DocumentLibrary, Microsoft.SharePoint.Client.BaseType.DocumentLibrary, Microsoft.SharePoint.Client.BaseType.GenericList), definition.Hidden)
                                         Dim fields = definition.Fields.ToList()
                                         If definition.UseReferenceId Then fields.Add(ListDefinitionBase.FieldDefinitionReferenceId)
                                         For Each field In fields.Where(Function(f) list.FindField(f.Name) Is Nothing)
                                             list.Fields.Add(New FieldData With {.Id = Guid.NewGuid, .InternalName = field.Name, .TypeName = TypeName(field.Type),
                                                 .LookupList = field.ForeignListTitel, .ShowField = If(field.ForeignListSystemField, If(field.ForeignListCustomField Is Nothing, Nothing, "maxx_" & field.ForeignListCustomField)),
                                                 .FieldRef = field.ReferenceField?.Name, .Choices = field.ChoiceElements.ToList(), .DefaultValue = field.DefaultChoiceElement,
                                                 .EnforceUniqueValues = field.EnforceUniqueValues})
                                         Next
                                     Next
                                     Return True
                                 End Function)
    End Function

    Private Function TypeName(type As FieldType) As String
        Select Case type
            Case FieldType.TextMultipleLines : Return "Note"
            Case FieldType.Reference : Return "Lookup"
            Case FieldType.ReferenceMulti : Return "LookupMulti"
            Case FieldType.PeopleAndGroups : Return "User"
            Case Else : Return type.ToString()
        End Select
    End Function

    ''' <summary>Converts text formats to a plain PDF (Courier, 60 lines a page); a PDF is handed back as it is.</summary>
    Private Function Convert(r As Request, data As ConvertDocumentContentRequestData) As Byte()
        Dim extension = If(data.FileNameExtension, "").ToLowerInvariant()
        If If(data.TargetFormat, "").TrimStart("."c).ToLowerInvariant() <> "pdf" OrElse Not ConvertibleFormats.Contains(extension) Then
            Throw New ServiceException("FileTypeNotSupportedException", $"Die Konvertierung von '{extension}' nach '{data.TargetFormat}' ist nicht möglich.")
        End If
        Dim content = data.Content
        If data.DocumentUniqueId <> Guid.Empty Then
            content = SiteStore.Run(r.SiteUrl, Function(s)
                                                   Dim found = s.GetList(data.DocumentLibraryName).LiveItems.FirstOrDefault(Function(i) i.UniqueId = data.DocumentUniqueId)
                                                   If found Is Nothing Then Throw New ServiceException("FileNotFoundException", "Das Dokument existiert nicht.")
                                                   Return SiteStore.ReadContent(s, found)
                                               End Function)
        End If
        If extension = ".pdf" Then Return content
        Dim lines = Encoding.UTF8.GetString(content).Replace(vbCr, "").Split({vbLf}, StringSplitOptions.None)
        Dim pages = Enumerable.Range(0, Math.Max(1, (lines.Length + 59) \ 60)).Select(Function(p) lines.Skip(p * 60).Take(60)).ToList()
        Dim objects As New List(Of String) From {"<</Type/Catalog/Pages 2 0 R>>",
            $"<</Type/Pages/Count {pages.Count}/Kids[{String.Join(" ", pages.Select(Function(p, i) $"{4 + 2 * i} 0 R"))}]>>",
            "<</Type/Font/Subtype/Type1/BaseFont/Courier/Encoding/WinAnsiEncoding>>"}
        For Each page In pages
            Dim stream = "BT /F1 10 Tf 40 800 Td 12 TL " & String.Concat(page.Select(Function(l) $"({l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")}) ' ")) & "ET"
            objects.Add($"<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]/Resources<</Font<</F1 3 0 R>>>>/Contents {objects.Count + 2} 0 R>>")
            objects.Add($"<</Length {Encoding.GetEncoding(1252).GetByteCount(stream)}>>stream{vbLf}{stream}{vbLf}endstream")
        Next
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Count - 1
            offsets.Add(Encoding.GetEncoding(1252).GetByteCount(pdf.ToString()))
            pdf.Append($"{i + 1} 0 obj{vbLf}{objects(i)}{vbLf}endobj{vbLf}")
        Next
        Dim xref = Encoding.GetEncoding(1252).GetByteCount(pdf.ToString())
        pdf.Append($"xref{vbLf}0 {objects.Count + 1}{vbLf}0000000000 65535 f {vbLf}")
        pdf.Append(String.Concat(offsets.Select(Function(o) $"{o:D10} 00000 n {vbLf}")))
        pdf.Append($"trailer{vbLf}<</Size {objects.Count + 1}/Root 1 0 R>>{vbLf}startxref{vbLf}{xref}{vbLf}%%EOF")
        Return Encoding.GetEncoding(1252).GetBytes(pdf.ToString())
    End Function

End Module

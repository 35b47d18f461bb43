''' <summary>
''' The settings view models against the Web API stand-in.
''' </summary>
Public Class ConfigTests

    ''' <summary>
    ''' Builds a fresh view model each time, so the names reflect what was saved, sorted so the
    ''' comparison does not depend on load order.
    ''' </summary>
    Private Shared Async Function KeywordNamesAsync(data As TestDataService) As Task(Of String())
        Dim viewModel = Await KeywordConfigViewModel.CreateKeywordConfigViewModelAsync(MaxxSite.NewWebApiClient(data), data, New TestMessageService)
        Return viewModel.KeywordCollection.Select(Function(k) k.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Async Function Keywords_AreAddedRenamedAndDeleted_ButNotTwiceByName() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Kategorien")
        Dim messages As New TestMessageService
        Dim keywords = Await KeywordConfigViewModel.CreateKeywordConfigViewModelAsync(MaxxSite.NewWebApiClient(data), data, messages)
        Assert.True(keywords.InitializeCompleted)
        ' Two new rows are added, and one SaveAsync sends both.
        keywords.KeywordCollection.Add(New KeywordConfigItem With {.Name = "Rechnung"})
        keywords.KeywordCollection.Add(New KeywordConfigItem With {.Name = "Angebot"})
        Await keywords.SaveAsync()
        Assert.Equal({"Angebot", "Rechnung"}, Await KeywordNamesAsync(data))

        ' A reload brings back the saved keywords with their ids, so the later rename and delete
        ' act on stored rows.
        keywords = Await KeywordConfigViewModel.CreateKeywordConfigViewModelAsync(MaxxSite.NewWebApiClient(data), data, messages)
        keywords.KeywordCollection.Add(New KeywordConfigItem With {.Name = "rechnung"})
        ' "rechnung" differs from the saved "Rechnung" only in case, and the save rejects it as a
        ' duplicate name.
        Await Assert.ThrowsAsync(Of ValidationException)(Function() keywords.SaveAsync())
        ' The rejected row is the last one added, so removing it restores a valid collection.
        keywords.KeywordCollection.Remove(keywords.KeywordCollection.Last())

        ' The rename and the delete go into a single save, after which only Offerte remains.
        keywords.KeywordCollection.Single(Function(k) k.Name = "Angebot").Name = "Offerte"
        keywords.SelectedKeyword = keywords.KeywordCollection.Single(Function(k) k.Name = "Rechnung")
        keywords.DeleteSelectedKeyword()
        Await keywords.SaveAsync()
        Assert.Equal({"Offerte"}, Await KeywordNamesAsync(data))
    End Function

    <Fact>
    Public Sub KeywordName_IsValidatedBesideANewRowWithoutName()
        ' The second row has no name; the named row must still validate without errors beside it.
        Dim keywords As New KeywordConfigItemCollection({New KeywordConfigItem(Guid.NewGuid(), "Rechnung"), New KeywordConfigItem()})
        Assert.Empty(keywords.First().GetValidationErrors())
    End Sub

    <Fact>
    Public Async Function Users_AreNotLoadedWhenTheLicenceIsRefused() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Benutzer")
        Dim failure As Exception = Nothing
        ' The licence string is checked by the server, which refuses it; the failure arrives
        ' through the callback, not as an exception.
        Dim users = UserConfigViewModel.CreateUserConfigViewModel(MaxxSite.NewWebApiClient(data), data.ProgramKey, data.DatabaseGuid, "ABCDEF123456ABCDEF", Sub(ex) failure = ex)
        ' WaitUntilAsync throws a TimeoutException after 20 s if no failure is ever reported.
        Await MaxxSite.WaitUntilAsync(Function() failure IsNot Nothing)

        Assert.IsType(Of MIVETIAException)(failure)
        Assert.False(users.InitializeCompleted)
        ' IsBusy is cleared even though loading failed.
        Assert.False(users.IsBusy)
        Assert.Null(users.UserCollection)
    End Function

    <Fact>
    Public Async Function UserGroups_SelectedGroupsAreStored() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("Gruppen")
        Dim accounting = Guid.NewGuid()
        ' Groups are written straight into the site store, so the view model finds them without
        ' any setup through the Web API.
        MaxxStubs.SharePoint.SiteStore.Run(MaxxSite.SiteUrl, Function(site)
                                                                 site.Groups.Add(New MaxxStubs.SharePoint.GroupData With {.ObjectId = accounting, .Name = "Buchhaltung"})
                                                                 site.Groups.Add(New MaxxStubs.SharePoint.GroupData With {.ObjectId = Guid.NewGuid(), .Name = "Vertrieb"})
                                                                 Return True
                                                             End Function)
        Dim api = MaxxSite.NewWebApiClient(data)
        Dim groups = Await UserGroupConfigViewModel.CreateUserGroupConfigViewModelAsync(api, data)
        Dim group = groups.UserGroups.Single(Function(g) g.ObjectId = accounting)
        Assert.False(group.Selected)
        group.Selected = True
        ' Setting Selected on one item marks the whole collection as changed.
        Assert.True(groups.UserGroups.HasChanges)

        Await groups.SaveAsync()

        ' A successful save clears HasChanges.
        Assert.False(groups.UserGroups.HasChanges)
        ' GetUserGroupInfos(True) returns only the stored selection, so the unselected Vertrieb
        ' group must not appear.
        Assert.Equal({"Buchhaltung"}, (Await api.GetUserGroupInfos(True)).Select(Function(g) g.Name))
    End Function
End Class

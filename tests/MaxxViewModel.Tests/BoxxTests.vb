''' <summary>
''' The inbox (MaxxBoxx): the signed-in user's documents in the chosen states, with read states
''' kept by the Web API.
''' </summary>
Public Class BoxxTests

    <Fact>
    Public Async Function Boxx_CountsUnreadDocuments_KeepsReadStates_AndDropsFinishedOnes() As Task
        ' A library of its own, so documents from other tests do not reach this inbox.
        Dim data = Await MaxxSite.NewLibraryAsync("Boxx")
        Dim client = Await MaxxSite.SignInAsync()
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' The signed-in user is matched by AAD object id, so the documents below are assigned
            ' to the account the inbox filters on.
            Dim anna = list.DocumentLibrary.UserCollection.Single(Function(u) u.ObjectId = client.CurrentUserAadObjectId)
            For Each name In {"eins.txt", "zwei.txt", "drei.txt", "fremd.txt"}
                Await MaxxSite.UploadAsync(list.DocumentLibrary, name, Sub(d)
                                                                          d.State = "1 - Offen"
                                                                          ' fremd.txt stays unassigned and serves as the
                                                                          ' document the inbox must leave out.
                                                                          If name <> "fremd.txt" Then d.AssignedToUserItem = anna
                                                                      End Sub)
            Next
        End Using
        data.IsMaxxBoxx = True
        ' The inbox filter is kept as JSON in the user settings: assigned to the current user, in
        ' state Offen or In Bearbeitung, with Erledigt as the finished state.
        data.UserSettings.MaxxBoxxSettingJsonString = New MaxxBoxxSetting With {
            .ParameterValuesAssignedTo = New List(Of Guid) From {client.CurrentUserAadObjectId},
            .ParameterValuesState = New List(Of String) From {"1 - Offen", "2 - In Bearbeitung"},
            .StateFinished = "3 - Erledigt", .NotificationIsEnabled = True}.ToJsonString()

        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' Three of the four uploads match; fremd.txt has no assignee.
            Assert.Equal(3, list.CollectionView.Count())
            Assert.Equal(3, list.Boxx.CountUnreadDocuments)
            ' Marking eins.txt with False lowers the unread count from 3 to 2.
            Await list.Boxx.SetDocumentReadStatesAsync(False, list.CollectionView.Where(Function(d) d.Name = "eins.txt"))
            Assert.Equal(2, list.Boxx.CountUnreadDocuments)
        End Using

        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' A freshly opened list still shows 2, so the read state was kept by the Web API, not
            ' just in memory.
            Assert.Equal(2, list.Boxx.CountUnreadDocuments)
            Assert.False(list.CollectionView.Single(Function(d) d.Name = "eins.txt").IsUnread)
            ' Finishing zwei.txt moves it out of the filtered states, which leaves eins (read) and
            ' drei (unread): one unread.
            Await list.Boxx.SetDocumentIsFinishedAsync(list.CollectionView.Where(Function(d) d.Name = "zwei.txt"))
            Assert.Equal({"drei.txt", "eins.txt"}, list.CollectionView.Select(Function(d) d.Name).OrderBy(Function(n) n))
            Assert.Equal(1, list.Boxx.CountUnreadDocuments)

            Dim notified = False
            list.ShowNewDocumentsDelegate = Sub() notified = True
            Dim anna = list.DocumentLibrary.UserCollection.Single(Function(u) u.ObjectId = list.ClientContext.CurrentUserAadObjectId)
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "vier.txt", Sub(d)
                                                                            d.State = "2 - In Bearbeitung"
                                                                            d.AssignedToUserItem = anna
                                                                        End Sub)
            ' vier.txt matches the filter, so the query both calls the notification delegate and
            ' raises the unread count from 1 to 2.
            Await list.ExecuteQueryAsync()
            Assert.True(notified)
            Assert.Equal(2, list.Boxx.CountUnreadDocuments)
        End Using
    End Function

    <Fact>
    Public Async Function Boxx_WithoutOptions_OpensEmpty() As Task
        Dim data = Await MaxxSite.NewLibraryAsync("BoxxNeu")
        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' The document is in a filtered-for state, yet without a MaxxBoxxSetting the inbox
            ' must still show nothing.
            Await MaxxSite.UploadAsync(list.DocumentLibrary, "offen.txt", Sub(d) d.State = "1 - Offen")
        End Using
        data.IsMaxxBoxx = True

        Using list = Await MaxxSite.OpenListAsync(data, New TestMessageService)
            ' With no options, initialization still completes, and the list is simply empty.
            Assert.True(list.InitializeCompleted)
            Assert.Empty(list.CollectionView)
            Assert.Equal(0, list.Boxx.CountUnreadDocuments)
        End Using
    End Function
End Class

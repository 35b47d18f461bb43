Imports MIVETIA.MaxxClient.ViewModel

''' <summary>
''' The settings wizard's logic (DialogHelper.ShowOnBoardingEinstellungen without its WPF window): the
''' licence key is validated by LicenseEditing, the licence server's refusal stops the connection and
''' nothing is stored; completing creates the root folders entered in the library.
''' </summary>
<Collection("Maxx")>
Public Class OnBoardingTests
    Private ReadOnly _database As New MaxxDatabase()

    ''' <summary>
    ''' Forces the shared Web API to start, builds the wizard with a callback that records any
    ''' failure from its background load, and waits for Settings in 50 ms steps, for 10 s at most.
    ''' It then gives each wizard a site URL of its own. If the deadline passes, Settings is still
    ''' Nothing, and setting SharePointURL fails.
    ''' </summary>
    Private Shared Async Function NewWizardAsync() As Task(Of OnBoardingViewModel)
        ' Reading Value runs the Lazy once, so the local server is up and WebApiClient.UrlLocal is
        ' set before any client is built.
        Dim unused = WebApiClient32Tests.Server.Value
        WebApiClient.Environment = WebApiEnvironment.Local
        Dim dataService As New OnBoardingDataService()
        Dim failure As Exception = Nothing
        Dim wizard = OnBoardingViewModel.CreateOnBoardingViewModel(New MessageService(), dataService,
            New WebApiClient(ProgramKey.Maxx, dataService.DatabaseGuid), Sub(ex) failure = ex)
        Dim deadline = Date.Now.AddSeconds(10)
        While wizard.Settings Is Nothing AndAlso Date.Now < deadline
            Await Task.Delay(50)
        End While
        ' A failure reported during the load would leave Settings unset, so this assertion names
        ' the real cause.
        Assert.Null(failure)
        ' Guid "N" formatting gives 32 hex digits with no dashes, so every call registers a site
        ' URL that no earlier test used.
        wizard.Settings.SharePointURL = $"https://contoso.sharepoint.test/sites/o{Guid.NewGuid():N}"
        wizard.Settings.DocumentLibraryName = "Dokumente"
        Return wizard
    End Function

    ''' <summary>
    ''' Splits an 18-character key into three 6-character fields. A shorter key makes Substring
    ''' throw ArgumentOutOfRangeException, and characters after the 18th are dropped.
    ''' </summary>
    Private Shared Sub EnterKey(wizard As OnBoardingViewModel, key As String)
        wizard.LicenseKey1 = key.Substring(0, 6)
        wizard.LicenseKey2 = key.Substring(6, 6)
        wizard.LicenseKey3 = key.Substring(12, 6)
    End Sub

    <Fact>
    Public Async Function WizardValidatesTheKeyWithLicenseEditingAndStopsAtTheLicenceRefusal() As Task
        Dim wizard = Await NewWizardAsync()
        ' The same 17 characters with each check character; LicenseEditing itself tells which it takes.
        Dim keys = "0123456789ABCDEFGHIJKLMNPQRSTUVWXYZ".Select(Function(c) "TEST00TEST00TEST0" & c).ToList()
        ' There are 35 candidate keys: 10 digits plus 25 letters, with no O.
        EnterKey(wizard, keys.First(Function(k) Not New LicenseEditing(k).IsValid()))
        Assert.Equal("Lizenznummer ungültig.", (Await Assert.ThrowsAsync(Of ValidationException)(Function() wizard.StepForwardAsync())).Message)

        ' Single throws unless exactly one candidate passes LicenseEditing, so the test also
        ' checks that exactly one check character is accepted.
        EnterKey(wizard, keys.Single(Function(k) New LicenseEditing(k).IsValid()))
        Assert.Equal("Die Lizenz ist ungültig.", (Await Assert.ThrowsAsync(Of MIVETIA.MIVETIAException)(Function() wizard.StepForwardAsync())).Message)
        ' Even after the refusal, the wizard stays on step 0 and keeps the entered values as
        ' unsaved changes.
        Assert.Equal(0, wizard.StepIndex)
        Assert.True(wizard.HasChanges)

        Await Assert.ThrowsAsync(Of MIVETIA.MIVETIAException)(Function() wizard.CompleteOnBoardingAsync())
        ' The refusal blocks completion before anything is persisted, so the host is not
        ' activated.
        Assert.False(DataAccess32.GetMaxxSettings().MaxxIsActivated)
        Assert.Equal(String.Empty, DataAccess32.GetLicense())
    End Function

    <Fact>
    Public Async Function CompletedWizardCreatesTheRootFoldersEnteredInTheLibrary() As Task
        Dim wizard = Await NewWizardAsync()
        ' Step 1 as after the site's registration, which the licence server's stand-in always refuses.
        wizard.StepIndex = 1
        ' The library later holds "Einkauf", so this lowercase name differs from an existing
        ' folder only in case, and completion rejects it.
        wizard.RootFolders.Add(New RootFolderItem With {.FolderName = "einkauf"})
        Await Assert.ThrowsAsync(Of ValidationException)(Function() wizard.CompleteOnBoardingAsync())
        ' The same row is renamed, so only one extra folder is added.
        wizard.RootFolders.Last().FolderName = "Projekte"

        Await wizard.CompleteOnBoardingAsync()
        ' Assert.Equal compares in order. The call must therefore return the seven names in
        ' exactly this alphabetical order, and Projekte is the only one the test added.
        Assert.Equal({"Einkauf", "Firstlineworker", "Geschäftsführung", "Marketing", "Projekte", "Rechnungswesen", "Verkauf"},
                     Await wizard.WebApiClient.GetDocumentLibraryRootFolderNamesAsync())
        Assert.True(DataAccess32.GetMaxxSettings().MaxxIsActivated)
    End Function
End Class

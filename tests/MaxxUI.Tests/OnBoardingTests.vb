Imports MIVETIA.MaxxClient.ViewModel

''' <summary>
''' The settings wizard's logic (DialogHelper.ShowOnBoardingEinstellungen without its WPF window): the
''' licence key is checked, the licence server's refusal stops the connection and nothing is stored.
''' </summary>
<Collection("Maxx")>
Public Class OnBoardingTests
    Private ReadOnly _database As New MaxxDatabase()

    <Fact>
    Public Async Function WizardStopsAtTheLicenceRefusalAndStoresNothing() As Task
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
        Assert.Null(failure)

        wizard.Settings.SharePointURL = $"https://contoso.sharepoint.test/sites/o{Guid.NewGuid():N}"
        wizard.Settings.DocumentLibraryName = "Dokumente"
        wizard.LicenseKey1 = "ABCDEF"
        Await Assert.ThrowsAsync(Of MIVETIA.MIVETIAException)(Function() wizard.StepForwardAsync())

        wizard.LicenseKey2 = "GHIJKL"
        wizard.LicenseKey3 = "MNOPQR"
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() wizard.StepForwardAsync())
        Assert.Equal(0, wizard.StepIndex)
        Assert.True(wizard.HasChanges)

        Await Assert.ThrowsAsync(Of MIVETIA.MIVETIAException)(Function() wizard.CompleteOnBoardingAsync())
        Assert.False(DataAccess32.GetMaxxSettings().MaxxIsActivated)
        Assert.Equal(String.Empty, DataAccess32.GetLicense())
    End Function
End Class

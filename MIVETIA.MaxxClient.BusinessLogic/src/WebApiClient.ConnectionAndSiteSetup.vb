' Wraps the service's Connection and Management endpoints as async calls on the partial
' WebApiClient class. Each method builds a request with CreateRequestMessage and passes it to
' SendRequestMessageAsync. Where a result is expected, it deserializes the response body into a
' Boolean or a data contract. The three connection calls pass the caller's license key and an
' encoded site URL, while the management calls use neither. The request stays in a Using block
' until the body has been read.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading.Tasks

Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Newtonsoft.Json

Imports MIVETIA.Base
Imports MIVETIA.MaxxClient.DataContracts

Partial Public Class WebApiClient
    Implements IWebApiClient
    ''' <summary>
    ''' Registers the given site with the service; the license key goes to CreateRequestMessage
    ''' rather than into the URL.
    ''' </summary>
    Public Async Function RegisterConnectionAsync(siteUrl As String, licenseKey As String) As Task Implements IWebApiClient.RegisterConnectionAsync
        Using request = CreateRequestMessage(HttpMethod.Post, $"Connection/Connect?siteUrl={System.Net.WebUtility.UrlEncode(siteUrl)}", licenseKey)
            Await SendRequestMessageAsync(request)
        End Using
    End Function
    ''' <summary>
    ''' Same request shape as RegisterConnectionAsync, but against Connection/Disconnect.
    ''' </summary>
    Public Async Function UnregisterConnectionAsync(siteUrl As String, licenseKey As String) As Task Implements IWebApiClient.UnregisterConnectionAsync
        Using request = CreateRequestMessage(HttpMethod.Post, $"Connection/Disconnect?siteUrl={System.Net.WebUtility.UrlEncode(siteUrl)}", licenseKey)
            Await SendRequestMessageAsync(request)
        End Using
    End Function
    Public Async Function CheckConnectionAvailabilityAsync(siteUrl As String, licenseKey As String) As Task(Of Boolean) Implements IWebApiClient.CheckConnectionAvailabilityAsync
        Using request = CreateRequestMessage(HttpMethod.Post, $"Connection/CheckAvailability?siteUrl={System.Net.WebUtility.UrlEncode(siteUrl)}", licenseKey)
            Dim response = Await SendRequestMessageAsync(request)
            ' The body is read as a JSON true or false.
            Return Await response.Content.ReadAsAsync(Of Boolean)()
        End Using
    End Function
    Public Async Function ApplicationConnectionTestAsync() As Task Implements IWebApiClient.ApplicationConnectionTestAsync
        Using request = CreateRequestMessage(HttpMethod.Get, "Management/ApplicationConnectionTest")
            Await SendRequestMessageAsync(request)
        End Using
    End Function
    Public Async Function SiteSetupAsync(data As SiteSetup) As Task(Of SiteSetupResult) Implements IWebApiClient.SiteSetupAsync
        Using request = CreateRequestMessage(HttpMethod.Post, "Management/SiteSetup")
            ' The SiteSetup contract is serialized as JSON into the request body.
            request.Content = New ObjectContent(Of SiteSetup)(data, New JsonMediaTypeFormatter)
            Dim response = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of SiteSetupResult)()
        End Using
    End Function
    Public Async Function ProgramDataExistsAsync() As Task(Of Boolean) Implements IWebApiClient.ProgramDataExistsAsync
        Using request = CreateRequestMessage(HttpMethod.Get, "Management/ProgramDataExists")
            Dim response = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of Boolean)()
        End Using
    End Function
    Public Async Function CheckSiteUpgradeAsync() As Task(Of SiteUpgradeResult) Implements IWebApiClient.CheckSiteUpgradeAsync
        Using request = CreateRequestMessage(HttpMethod.Post, "Management/CheckSiteUpgrade")
            ' The library name is read from CurrentSettings at call time, so the check uses
            ' whatever settings are current when it is called.
            Dim upgrade As New SiteUpgrade() With {
                .DocumentLibraryName = Me.CurrentSettings.DocumentLibraryName
            }

            request.Content = New ObjectContent(Of SiteUpgrade)(upgrade, New JsonMediaTypeFormatter)
            Dim response = Await SendRequestMessageAsync(request)
            Dim r = Await response.Content.ReadAsAsync(Of SiteUpgradeResult)()

            Return r
        End Using
    End Function
End Class

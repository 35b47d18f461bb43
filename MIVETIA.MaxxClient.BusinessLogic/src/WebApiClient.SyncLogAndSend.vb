' Sends requests to a web API to store keywords and to count, fetch and update sync-log items, and
' wraps a SharePoint client context so its queries run one at a time after a token refresh. Each
' public WebApiClient method builds a message with CreateRequestMessage, adds a JSON body where
' needed, and passes it through SendRequestMessageAsync, which turns failed replies into
' exceptions before any body is read. SPClientContext keeps a second context only to refresh its
' token before each base query.
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint.Client.Search
Imports Microsoft.SharePoint.Client.Taxonomy
Imports Newtonsoft.Json
Imports MIVETIA.Base
Imports MIVETIA.MaxxClient.DataContracts
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Threading

Partial Public Class WebApiClient
    Implements IWebApiClient

#Region "Implementation of IWebApiClient"

    Public Async Function StoreKeywords(data As StoreKeywordsRequestData) As Task Implements IWebApiClient.StoreKeywords
        Dim request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, "Taxonomy/StoreKeywords")
        Using request
            ' The request data is serialized as the JSON body; the server route is relative to
            ' whatever base address HttpClient carries.
            request.Content = New ObjectContent(Of StoreKeywordsRequestData)(data, New JsonMediaTypeFormatter)
            Await SendRequestMessageAsync(request)
        End Using
    End Function

    Public Async Function GetCountSyncLogItemsAsync() As Task(Of Integer) Implements IWebApiClient.GetCountSyncLogItemsAsync
        Dim request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, "Management/GetCountSyncLogItems")
        Using request
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of Integer)()
        End Using
    End Function

    Public Async Function GetSyncLogItemsAsync() As Task(Of IEnumerable(Of SyncLogItem)) Implements IWebApiClient.GetSyncLogItemsAsync
        Dim request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, "Management/GetSyncLogItems")
        Using request
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of IEnumerable(Of SyncLogItem))()
        End Using
    End Function

    Public Async Function UpdateSyncLogItemsStateAsync(idFrom As Integer, idTo As Integer, state As Integer) As Task Implements IWebApiClient.UpdateSyncLogItemsStateAsync
        ' All three values travel in the query string, so this POST carries no body.
        Dim request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, $"Management/UpdateSyncLogItemsState?idFrom={idFrom}&idTo={idTo}&state={state}")
        Using request
            Await SendRequestMessageAsync(request)
        End Using
    End Function

#End Region

    Private Async Function SendRequestMessageAsync(request As HttpRequestMessage) As Task(Of HttpResponseMessage)
        Dim response As HttpResponseMessage = Await HttpClient.SendAsync(request)
        ' Only a 400 carrying the MaxxServerExceptionType header becomes a MIVETIAException, with
        ' the reply body as its message. Any other 400 falls through to EnsureSuccessStatusCode.
        If response.StatusCode = HttpStatusCode.BadRequest AndAlso response.Headers.Contains("MaxxServerExceptionType") Then
            Dim message As String = Await response.Content.ReadAsStringAsync()
            Throw New MIVETIAException(message)
        End If
        ' Any other non-success status, including a 400 without the header, raises
        ' HttpRequestException here; on success the response goes back undisposed so callers can
        ' still read its content.
        response.EnsureSuccessStatusCode()
        Return response
    End Function

End Class

Public Class SPClientContext
    Inherits Microsoft.SharePoint.Client.ClientContext

    Private _maxxClientContext As ClientContext = Nothing
    ''' <summary>
    ''' A count of one lets only one ExecuteQueryAsync call on this instance proceed at a time, so a
    ''' refresh and its query are not interleaved with another call's.
    ''' </summary>
    Private _semaphoreSlim As New SemaphoreSlim(1, 1)

    Public Sub New(webFullUrl As String, maxxClientContext As ClientContext)
        MyBase.New(webFullUrl)
        _maxxClientContext = maxxClientContext
    End Sub

    ''' <summary>
    ''' Gives the override a route to the base query that does not re-enter the override and wait on
    ''' the semaphore it already holds.
    ''' </summary>
    Private Function ExecuteQueryAsyncBase() As Task
        Return MyBase.ExecuteQueryAsync()
    End Function

    Public Overrides Async Function ExecuteQueryAsync() As Task
        Await _semaphoreSlim.WaitAsync()
        Try
            Await _maxxClientContext.RefreshTokenAsync()
            Await ExecuteQueryAsyncBase()
        Finally
            _semaphoreSlim.Release()
        End Try
    End Function

End Class

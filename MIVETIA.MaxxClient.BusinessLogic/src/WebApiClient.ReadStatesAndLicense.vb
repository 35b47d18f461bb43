' Wraps web API endpoints for per-user document read states, license information, a document
' viewer key and user lists. Each method builds a request with CreateRequestMessage and sends it
' with SendRequestMessageAsync. Read methods then deserialize the response body with ReadAsAsync.
' Write methods put the user id in the query string and the payload in a JSON body, and finish
' once the send is awaited, without reading the response.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports MIVETIA.MaxxClient.DataContracts



Partial Public Class WebApiClient
    Implements IWebApiClient


    Public Async Function GetDocumentReadStatesAsync(userId As Guid) As Task(Of IEnumerable(Of DocumentReadState)) Implements IWebApiClient.GetDocumentReadStatesAsync

        ' The Guid is interpolated in its default hyphenated form. Because Return awaits inside
        ' the Using block, the request is disposed only after the body has been read.
        Using request = CreateRequestMessage(HttpMethod.Get, $"Document/GetDocumentReadStates?userId={userId}")
            Dim response = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of IEnumerable(Of DocumentReadState))
        End Using

    End Function

    Public Async Function StoreDocumentReadStatesAsync(userId As Guid, documentStates As IEnumerable(Of DocumentReadState)) As Task Implements IWebApiClient.StoreDocumentReadStatesAsync

        Using request = CreateRequestMessage(HttpMethod.Post, $"Document/StoreDocumentReadStates?userId={userId}")
            ' The whole sequence is serialized as one JSON array, so an empty sequence is sent as
            ' [].
            request.Content = New ObjectContent(Of IEnumerable(Of DocumentReadState))(documentStates, New JsonMediaTypeFormatter)
            Dim response = Await SendRequestMessageAsync(request)
        End Using

    End Function

    Public Async Function UpdateDocumentReadStatesAsync(userId As Guid, isUnread As Boolean, documentUniqueIds As IEnumerable(Of Guid)) As Task Implements IWebApiClient.UpdateDocumentReadStatesAsync

        ' Boolean interpolation gives "True" or "False", e.g. isUnread=True produces
        ' ...&isUnread=True.
        Using request = CreateRequestMessage(HttpMethod.Post, $"Document/UpdateDocumentReadStates?userId={userId}&isUnread={isUnread}")
            request.Content = New ObjectContent(Of IEnumerable(Of Guid))(documentUniqueIds, New JsonMediaTypeFormatter)
            Dim response = Await SendRequestMessageAsync(request)
        End Using

    End Function

    Public Async Function RemoveDocumentReadStatesAsync(userId As Guid, documentUniqueIds As IEnumerable(Of Guid)) As Task Implements IWebApiClient.RemoveDocumentReadStatesAsync

        Using request = CreateRequestMessage(HttpMethod.Post, $"Document/RemoveDocumentReadStates?userId={userId}")
            ' Only document ids are sent here, with no read flag alongside them.
            request.Content = New ObjectContent(Of IEnumerable(Of Guid))(documentUniqueIds, New JsonMediaTypeFormatter)
            Dim response = Await SendRequestMessageAsync(request)
        End Using

    End Function

    Public Async Function GetLicenseInfoAsync(licenseKey As String) As Task(Of LicenseInfo) Implements IWebApiClient.GetLicenseInfoAsync

        ' The license key is passed to CreateRequestMessage as a separate argument rather than
        ' placed in the query string, as GetUsersAsync also does.
        Using request = CreateRequestMessage(HttpMethod.Get, "License/GetLicenseInfo", licenseKey)
            Dim response = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of LicenseInfo)
        End Using

    End Function

    Public Async Function GetKeyDocumentViewerAsync() As Task(Of String) Implements IWebApiClient.GetKeyDocumentViewerAsync

        Using request = CreateRequestMessage(HttpMethod.Get, "Management/GetKeyDocumentViewer")
            Dim response = Await SendRequestMessageAsync(request)
            ' The body is deserialized by the content's formatters as a single string value, not
            ' returned as raw text.
            Return Await response.Content.ReadAsAsync(Of String)
        End Using

    End Function

    Public Async Function GetUsersAsync(licenseKey As String) As Task(Of IEnumerable(Of String)) Implements IWebApiClient.GetUsersAsync

        Using request = CreateRequestMessage(HttpMethod.Get, "User/GetUsers", licenseKey)
            Dim response = Await SendRequestMessageAsync(request)
            Return Await response.Content.ReadAsAsync(Of IEnumerable(Of String))
        End Using

    End Function

End Class

' Wraps the user and user-group endpoints of a web API as async methods on the partial
' WebApiClient class. Each call builds a request for a relative "User/..." route, hands it to
' SendRequestMessageAsync, and for reads deserializes the response body with ReadAsAsync. Uploads
' send their collections as JSON bodies through ObjectContent with a JsonMediaTypeFormatter. Each
' request sits in a Using block, so it is disposed once the send and any body read finish.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Threading.Tasks
Imports MIVETIA.MaxxClient.DataContracts

Partial Public Class WebApiClient

    Public Async Function StoreUsersAsync(licenseKey As String, users As IEnumerable(Of String)) As Task Implements IWebApiClient.StoreUsersAsync

        ' Only this call passes a license key to CreateRequestMessage; the JSON body must be
        ' attached before sending.
        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, "User/StoreUsers", licenseKey)
            request.Content = New ObjectContent(Of IEnumerable(Of String))(users, New JsonMediaTypeFormatter())

            Await SendRequestMessageAsync(request)
        End Using

    End Function

    Public Async Function GetUserInfosAsync() As Task(Of IEnumerable(Of UserInfo)) Implements IWebApiClient.GetUserInfosAsync

        Dim result As IEnumerable(Of UserInfo)

        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, "User/GetUserInfos")
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            ' The body is read inside the Using, so reading finishes before the request is
            ' disposed.
            result = Await response.Content.ReadAsAsync(Of IEnumerable(Of UserInfo))()
        End Using

        Return result
    End Function

    Public Async Function CheckUserAsync(siteUrl As String, userName As String) As Task
        ' Unlike the other calls, this request is built directly rather than through
        ' CreateRequestMessage. Both values are URL-encoded so that an & or = inside them cannot
        ' split the query; for example, a user name of "a&b" is sent as "a%26b".
        Using request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, $"User/CheckUser?siteUrl={System.Net.WebUtility.UrlEncode(siteUrl)}&userName={System.Net.WebUtility.UrlEncode(userName)}")
            Await SendRequestMessageAsync(request)
        End Using

    End Function

    Public Async Function GetUserMemberOf(userId As Guid) As Task(Of IEnumerable(Of Guid)) Implements IWebApiClient.GetUserMemberOf

        Dim result As IEnumerable(Of Guid)

        ' The Guid is interpolated in its default hyphenated form.
        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, $"User/GetUserMemberOf?userId={userId}")
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            result = Await response.Content.ReadAsAsync(Of IEnumerable(Of Guid))()
        End Using

        Return result
    End Function

    Public Async Function GetUserPermissionsAsync(userName As String) As Task(Of Dictionary(Of Integer, Boolean)) Implements IWebApiClient.GetUserPermissionsAsync

        Dim result As Dictionary(Of Integer, Boolean)

        ' The library name is read from CurrentSettings on every call, so a settings change
        ' affects the next request.
        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, $"User/GetUserPermissions?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}&userName={System.Net.WebUtility.UrlEncode(userName)}")
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            result = Await response.Content.ReadAsAsync(Of Dictionary(Of Integer, Boolean))()
        End Using

        Return result
    End Function

    Public Async Function GetUserGroupInfos(onlySelectedGroups As Boolean) As Task(Of IEnumerable(Of UserGroupInfo)) Implements IWebApiClient.GetUserGroupInfos

        Dim result As IEnumerable(Of UserGroupInfo)

        Dim requestUri = "User/GetUserGroupInfos"

        ' The flag only picks the route; both routes deserialize into the same UserGroupInfo
        ' sequence.
        If onlySelectedGroups Then
            requestUri = "User/GetSelectedUserGroupInfos"
        End If

        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Get, requestUri)
            Dim response As HttpResponseMessage = Await SendRequestMessageAsync(request)
            result = Await response.Content.ReadAsAsync(Of IEnumerable(Of UserGroupInfo))()
        End Using

        Return result
    End Function

    Public Async Function StoreUserGroups(groups As IEnumerable(Of Guid)) As Task Implements IWebApiClient.StoreUserGroups

        Using request As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, "User/StoreUserGroups")
            request.Content = New ObjectContent(Of IEnumerable(Of Guid))(groups, New JsonMediaTypeFormatter())

            Await SendRequestMessageAsync(request)
        End Using

    End Function

End Class

' Wraps a SharePoint client context and signs it in by one of three routes: user name and password
' credentials, an Azure AD token acquired through ADAL (silently from a cache or by prompting), or
' a token returned by a caller-supplied delegate. Each factory builds the instance and then awaits
' the matching LogOnAsync, which reads the site URLs and, except on the delegate route, the
' current user's details into the read-only properties. On the token routes a handler writes the
' bearer token onto every outgoing request. RefreshTokenAsync renews an expired token, and
' SendHttpRequestMessageAsync calls it before sending raw HTTP requests.
Imports System
Imports System.Net
Imports System.Threading.Tasks
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Microsoft.SharePoint.Client
Imports System.Collections.Generic

Public Class ClientContext

  Public ReadOnly Property ServerUrl As String = Nothing
  Public ReadOnly Property Url As String = Nothing
  ''' <summary>
  ''' The user properties are filled only by ReadUserInfoAsync, so a context created through the
  ''' token delegate leaves them Nothing and the object id as an empty Guid.
  ''' </summary>
  Public ReadOnly Property CurrentUserPrincipalName As String = Nothing
  Public ReadOnly Property CurrentUserTitle As String = Nothing
  Public ReadOnly Property CurrentUserAadObjectId As Guid

  ''' <summary>
  ''' Backed by _context, which only SetContext replaces, so the request handler stays attached to
  ''' the current context.
  ''' </summary>
  Friend ReadOnly Property Context As SPClientContext = Nothing

  Private Property Token As String = Nothing
  Private Property TokenExpiresOn As Date? = Nothing
  Private Property AuthenticationContext As AuthenticationContext = Nothing
  Private Property ClientId As String = Nothing
  Private Property RedirectUri As Uri = Nothing
  Private Property TargetServiceUrl As String = Nothing
  Private Property TenantDomain As String = Nothing
  ''' <summary>
  ''' Holds the signed-in account's id, so a token renewed during RefreshTokenAsync can be rejected
  ''' if a different account signed in.
  ''' </summary>
  Private Property TokenUserInfoUniqueId As String
  Private Property TokenBasedAuthentication As Boolean = False
  Private Property ClientCredential As ClientCredential = Nothing
  ''' <summary>
  ''' True only after AcquireTokenAsync got a token without showing a prompt. LogOnAsync reads it to
  ''' decide whether a failure is worth an interactive retry.
  ''' </summary>
  Private Property IsSilentTokenSuccess As Boolean = False
  Private Property InitialUrl As String = Nothing
  ''' <summary>
  ''' Prevents attaching the handler twice and tells SetContext whether there is a handler to detach
  ''' from the old context.
  ''' </summary>
  Private _executingWebRequestHandlerAdded As Boolean = False

  ''' <summary>
  ''' Private, so instances come only from the CreateClientContextAsync factories, which always
  ''' await a log-on before returning.
  ''' </summary>
  Private Sub New(Url As String)
    Me.InitialUrl = Url
    Me.SetContext(New SPClientContext(Url, Me))
  End Sub

  Private Sub SetContext(value As SPClientContext)
    ' Detaches the handler from the outgoing context and clears the flag, so the next
    ' AddHandlerExecutingWebRequest attaches to the new context.
    If Me._context IsNot Nothing AndAlso Me._executingWebRequestHandlerAdded Then
      RemoveHandler Me.Context.ExecutingWebRequest, AddressOf Me.ExecutingWebRequestEventHandler
      Me._executingWebRequestHandlerAdded = False
    End If
    Me._context = value
  End Sub

  Private Sub AddHandlerExecutingWebRequest()
    If Not Me._executingWebRequestHandlerAdded Then
      AddHandler Me.Context.ExecutingWebRequest, AddressOf Me.ExecutingWebRequestEventHandler
      Me._executingWebRequestHandlerAdded = True
    End If
  End Sub

  ''' <summary>
  ''' Copies the characters one by one because SharePointOnlineCredentials takes a SecureString, not
  ''' a plain string.
  ''' </summary>
  Private Shared Function CreateSecurePassword(password As String) As Security.SecureString
    Dim securePassword As New Security.SecureString()
    For Each c As Char In password
      securePassword.AppendChar(c)
    Next
    Return securePassword
  End Function

  Private Sub ExecutingWebRequestEventHandler(sender As Object, e As WebRequestEventArgs)
    ' Reads Token on every request, so a token replaced later by RefreshTokenAsync is used by
    ' later queries.
    e.WebRequestExecutor.RequestHeaders("Authorization") = $"Bearer {Me.Token}"
  End Sub

  Public Shared Async Function CreateClientContextAsync(siteUrl As String, userName As String, password As String) As Task(Of ClientContext)
    Dim clientContext = New ClientContext(siteUrl)
    Await clientContext.LogOnAsync(userName, password)
    Return clientContext
  End Function

  Public Shared Async Function CreateClientContextAsync(siteUrl As String, tenantName As String, clientId As String, redirectUri As Uri) As Task(Of ClientContext)
    ' Defaults to trying a silent sign-in first and checking the user's license.
    Dim clientContext As ClientContext = Await ClientContext.CreateClientContextAsync(siteUrl, tenantName, clientId, redirectUri, True, True)
    Return clientContext
  End Function

  Public Shared Async Function CreateClientContextAsync(siteUrl As String, tenantName As String, clientId As String, redirectUri As Uri, silent As Boolean, checkUserLicense As Boolean) As Task(Of ClientContext)
    Dim clientContext = New ClientContext(siteUrl)
    Await clientContext.LogOnAsync(tenantName, clientId, redirectUri, silent, checkUserLicense)
    Return clientContext
  End Function

  Public Shared Async Function CreateClientContextAsync(siteUrl As String, tokenDelegate As Func(Of Task(Of String))) As Task(Of ClientContext)
    Dim clientContext = New ClientContext(siteUrl)
    Await clientContext.LogOnAsync(tokenDelegate)
    Return clientContext
  End Function


  Public Async Function GetDocumentLibraryNamesAsync() As Task(Of IEnumerable(Of String))
    Dim lists As ListCollection = Me.Context.Web.Lists
    Me.Context.Load(lists)
    Await Me.Context.ExecuteQueryAsync()
    ' Filtering runs on the client over the already loaded list collection.
    Return From x In lists
           Where x.BaseType = BaseType.DocumentLibrary
           Select x.Title
  End Function

  Public Async Function GetListNamesAsync() As Task(Of IEnumerable(Of String))
    Dim lists As ListCollection = Me.Context.Web.Lists
    Me.Context.Load(lists)
    Await Me.Context.ExecuteQueryAsync()
    Return From x In lists
           Select x.Title
  End Function

  Friend Async Function SendHttpRequestMessageAsync(requestMessage As Net.Http.HttpRequestMessage) As Task(Of Net.Http.HttpResponseMessage)
    ' Renews the token first, so the header built next never carries a token that is known to have
    ' expired.
    Await Me.RefreshTokenAsync()
    Using client As New Net.Http.HttpClient
      requestMessage.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Me.Token)
      Dim result = Await client.SendAsync(requestMessage)
      ' Throws for any non-success status instead of returning the failed response.
      result.EnsureSuccessStatusCode()
      Return result
    End Using
  End Function

  Friend Async Function RefreshTokenAsync() As Task
    ' Password logons never set TokenBasedAuthentication, so nothing happens for them. Delegate
    ' logons leave TokenExpiresOn Nothing, so both checks below skip for them.
    If Me.TokenBasedAuthentication Then
      ' Checks the shared cache first, because another context may already have stored a newer
      ' token. Example: the token expired at 10:00, it is now 10:05 and the cache holds a token
      ' valid until 11:00, so that token is adopted and the second check finds nothing to do.
      If Me.TokenExpiresOn IsNot Nothing _
        AndAlso Now > Me.TokenExpiresOn Then
        Dim result As AuthenticationResult = Caching.Cache.GetAuthentication(Me.InitialUrl,
                                                                             Me.TenantDomain, Me.ClientId,
                                                                             Me.RedirectUri)
        If result IsNot Nothing AndAlso Not Me.Token.Equals(result.AccessToken) Then
          Me.Token = result.AccessToken
          Me.TokenExpiresOn = result.ExpiresOn.LocalDateTime
        End If
      End If
      ' Still expired, either because the cache had no entry or it held the same token, so a new
      ' token is requested.
      If Me.TokenExpiresOn IsNot Nothing _
        AndAlso Now > Me.TokenExpiresOn Then
        Dim result As AuthenticationResult = Nothing
        If Me.RedirectUri IsNot Nothing Then
          result = Await Me.AuthenticationContext.AcquireTokenAsync(Me.TargetServiceUrl, Me.ClientId,
                                                                    Me.RedirectUri,
                                                                    (New PlatformParameters(PromptBehavior.Auto))) _
            .ConfigureAwait(False)
          ' Auto prompts only when needed. If someone else signs in, the refresh fails with
          ' "user_mismatch" rather than silently switching accounts.
          If Not Me.TokenUserInfoUniqueId.Equals(result.UserInfo.UniqueId) Then Throw New AdalException("user_mismatch")
        ElseIf Me.ClientCredential IsNot Nothing Then
          result = Await Me.AuthenticationContext.AcquireTokenAsync(Me.TargetServiceUrl, Me.ClientCredential) _
            .ConfigureAwait(False)
        End If
        Me.Token = result.AccessToken
        Me.TokenExpiresOn = result.ExpiresOn.LocalDateTime
        ' Only the redirect-URI route reads from the cache, so only that route writes back to it.
        If Me.RedirectUri IsNot Nothing Then
          Caching.Cache.AddAuthentication(result, Me.InitialUrl, Me.TenantDomain, Me.ClientId, Me.RedirectUri)
        End If
      End If
    End If
  End Function

  Private Async Function LogOnAsync(userName As String, password As String) As Task
    Me.Context.Credentials = New SharePointOnlineCredentials(userName, ClientContext.CreateSecurePassword(password))
    Await Me.ReadWebsiteInfosAsync()
    Await Me.ReadUserInfoAsync()
  End Function

  ''' <summary>
  ''' Loops so that a failed silent attempt can be repeated once with a prompt. Because
  ''' IsSilentTokenSuccess is reset on each pass, a pass that is not silent rethrows instead of
  ''' looping again.
  ''' </summary>
  Private Async Function LogOnAsync(tenantName As String, clientId As String, redirectUri As Uri, silent As Boolean, checkUserLicense As Boolean) As Task
    Dim logonCompleted As Boolean = False
    While Not logonCompleted
      Me.IsSilentTokenSuccess = False
      Await Me.AcquireTokenAsync("https://login.microsoftonline.com", $"{tenantName}.onmicrosoft.com", $"https://{tenantName}.sharepoint.com", clientId, redirectUri, silent)
      Me.Context.DisableReturnValueCache = True
      Me.AddHandlerExecutingWebRequest()

      Try
        Await Me.ReadWebsiteInfosAsync()
        Await Me.ReadUserInfoAsync()
      Catch ex As Net.WebException
        ' A cached or silently obtained token may still be refused by the server, so the sign-in
        ' is retried with a prompt.
        If Me.IsSilentTokenSuccess Then
          'try again with no silent login
          silent = False
          Continue While
        End If
        If ex.Response IsNot Nothing _
            AndAlso GetType(HttpWebResponse).IsAssignableFrom(ex.Response.GetType) Then
          Dim httpResp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
          ' Maps HTTP 403 to an application exception saying the user has no access to the site.
          ' Other failures propagate unchanged.
          If httpResp.StatusCode = HttpStatusCode.Forbidden Then
            Throw New MIVETIAException("Dieser Benutzer hat keinen Zugriff auf diese SharePoint-Site.")
          Else
            Throw
          End If
        Else
          Throw
        End If
      End Try

      ' Needs CurrentUserPrincipalName, so it must run after ReadUserInfoAsync.
      If checkUserLicense Then
        Try
          Dim lClient As New WebApiClient
          Await lClient.CheckUserAsync(Me.Url, Me.CurrentUserPrincipalName)
        Catch ex As MIVETIAException
          ' A silently chosen account may lack a license. The context is rebuilt and the loop
          ' re-runs with the account-selection prompt, so the user can pick another account.
          If silent And Me.IsSilentTokenSuccess Then
            Me.SetContext(New SPClientContext(Me.InitialUrl, Me))
            'try again with no silent login
            silent = False
            Continue While
          End If
          Throw
        End Try
      End If

      logonCompleted = True
    End While

  End Function

  ''' <summary>
  ''' Stores the authority, client id, redirect URI, resource and tenant in fields, because
  ''' RefreshTokenAsync reuses them later.
  ''' </summary>
  Private Async Function AcquireTokenAsync(authUrl As String, tenantDomain As String,
                                     targetServiceUrl As String, clientId As String, redirectUri As Uri,
                                     silent As Boolean) As Task
    Me.AuthenticationContext = New AuthenticationContext($"{authUrl}/{tenantDomain}")
    Me.ClientId = clientId
    Me.RedirectUri = redirectUri
    Me.TargetServiceUrl = targetServiceUrl
    Me.TenantDomain = tenantDomain
    ' Silent order: the cache first, then ADAL with PromptBehavior.Never. Any AdalException falls
    ' through to the interactive request below.
    If silent Then
      Try
        Dim result As AuthenticationResult = Caching.Cache.GetAuthentication(Me.InitialUrl, tenantDomain, clientId,
                                                                             redirectUri)
        If result Is Nothing Then
          result = Await Me.AuthenticationContext.AcquireTokenAsync(targetServiceUrl, clientId, redirectUri,
                                                                    (New PlatformParameters(PromptBehavior.Never))) _
            .ConfigureAwait(False)
          Caching.Cache.AddAuthentication(result, Me.InitialUrl, tenantDomain, clientId, redirectUri)
        End If
        Me.Token = result.AccessToken
        Me.TokenExpiresOn = result.ExpiresOn.LocalDateTime
        Me.TokenUserInfoUniqueId = result.UserInfo.UniqueId
        Me.TokenBasedAuthentication = True
        Me.IsSilentTokenSuccess = True
        Return
      Catch ex As AdalException
      End Try
    End If
    ' SelectAccount always lets the user choose an account. The result is cached for later silent
    ' logons and refreshes.
    Dim authResult As AuthenticationResult = Await Me.AuthenticationContext.
                                               AcquireTokenAsync(targetServiceUrl, clientId, redirectUri,
                                                                 (New PlatformParameters(PromptBehavior.SelectAccount))) _
                                                   .ConfigureAwait(False)
    Caching.Cache.AddAuthentication(authResult, Me.InitialUrl, tenantDomain, clientId, redirectUri)
    Me.Token = authResult.AccessToken
    Me.TokenExpiresOn = authResult.ExpiresOn.LocalDateTime
    Me.TokenUserInfoUniqueId = authResult.UserInfo.UniqueId
    Me.TokenBasedAuthentication = True
  End Function

  ''' <summary>
  ''' The delegate is called only once. No expiry is recorded, so this token is never renewed, and
  ''' user details are not read.
  ''' </summary>
  Private Async Function LogOnAsync(tokenDelegate As Func(Of Task(Of String))) As Task
    Me.Token = Await tokenDelegate()
    Me.TokenBasedAuthentication = True
    Me.Context.DisableReturnValueCache = True
    Me.AddHandlerExecutingWebRequest()
    Await Me.ReadWebsiteInfosAsync()
  End Function

  Private Async Function ReadWebsiteInfosAsync() As Task
    ' Loads only the three properties used below.
    Me.Context.Load(Of Web)(Me.Context.Web, New Linq.Expressions.Expression(Of Func(Of Web, Object))() {Function(w As Web) DirectCast(w.Title, Object), Function(w As Web) DirectCast(w.ServerRelativeUrl, Object), Function(w As Web) DirectCast(w.Url, Object)})
    Await Me.Context.ExecuteQueryAsync()
    Me._url = Me.Context.Web.Url
    Me._serverUrl = System.Text.RegularExpressions.Regex.Replace(Me.Context.Web.Url,
                    System.Text.RegularExpressions.Regex.Escape(Me.Context.Web.ServerRelativeUrl) & "$",
                                                                 String.Empty,
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase)
  End Function

  Private Async Function ReadUserInfoAsync() As Task
    ' All four loads are sent in the single ExecuteQueryAsync round trip below.
    Me.Context.Load(Of User)(Me.Context.Web.CurrentUser, New Linq.Expressions.Expression(Of Func(Of User, Object))() {Function(u As User) DirectCast(u.UserPrincipalName, Object)})
    Me.Context.Load(Of User)(Me.Context.Web.CurrentUser, New Linq.Expressions.Expression(Of Func(Of User, Object))() {Function(u As User) DirectCast(u.Email, Object)})
    Me.Context.Load(Of User)(Me.Context.Web.CurrentUser, New Linq.Expressions.Expression(Of Func(Of User, Object))() {Function(u As User) DirectCast(u.AadObjectId, Object)})
    Me.Context.Load(Of User)(Me.Context.Web.CurrentUser, New Linq.Expressions.Expression(Of Func(Of User, Object))() {Function(u As User) DirectCast(u.Title, Object)})
    Await Me.Context.ExecuteQueryAsync()
    ' A principal name containing "#ext#" is replaced by the account's email address.
    If Me.Context.Web.CurrentUser.UserPrincipalName.ToLower.Contains("#ext#") Then
      Me._currentUserPrincipalName = Me.Context.Web.CurrentUser.Email
    Else
      Me._currentUserPrincipalName = Me.Context.Web.CurrentUser.UserPrincipalName
    End If
    ' The Guid constructor throws if NameId is not a GUID string.
    Me._currentUserAadObjectId = New Guid(Me.Context.Web.CurrentUser.AadObjectId.NameId)
    Me._currentUserTitle = Me.Context.Web.CurrentUser.Title
  End Function


End Class

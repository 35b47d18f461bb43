' Wraps calls to a remote web API that lists document libraries, their root folders and conversion
' support, and converts documents to other formats. Each constructor builds its own HttpClient
' whose base address comes from the shared Environment setting. Each call builds a request with
' identity headers, sends it through SendRequestMessageAsync and reads the typed result with
' ReadAsAsync. The program key and database id are fixed at construction, while the configuration
' settings can be replaced at any time and are read again on every call that needs them.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Management
Imports System

Partial Public Class WebApiClient
    Implements IWebApiClient

    ''' <summary>
    ''' Shared by all instances. Url reads it only when a constructor runs, so changing it later
    ''' does not move clients that already exist.
    ''' The setting MAXX_WEBAPI_URL (environment variable) selects Local and gives its address.
    ''' </summary>
    Public Shared Property Environment As WebApiEnvironment = If(System.Environment.GetEnvironmentVariable("MAXX_WEBAPI_URL") Is Nothing, WebApiEnvironment.Test, WebApiEnvironment.Local)

    ''' <summary>
    ''' Address of the Local service; settable, so that it can point at plain http on this machine.
    ''' </summary>
    Public Shared Property UrlLocal As String = If(System.Environment.GetEnvironmentVariable("MAXX_WEBAPI_URL"), "https://localhost:44353/api/")
    ''' <summary>
    ''' Address used when Environment is Test, the default whenever MAXX_WEBAPI_URL is unset.
    ''' </summary>
    Private Const UrlCloudTest As String = "https://cloud-test.example/api/"
    Private Const UrlCloudProduction As String = "https://cloud.example/api/"

    ''' <summary>
    ''' Maps Environment to a base address; Case Else throws for any value outside the three named
    ''' members, such as an integer cast to the enum.
    ''' </summary>
    Private ReadOnly Property Url As String
        Get
            Select Case Environment
                Case WebApiEnvironment.Production
                    Return UrlCloudProduction
                Case WebApiEnvironment.Test
                    Return UrlCloudTest
                Case WebApiEnvironment.Local
                    Return UrlLocal
                Case Else
                    Throw New InvalidOperationException("Invalid WebApiEnvironment")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Runs the parameterless constructor first, then stores the key and database id, then the
    ''' settings, so every instance starts with a configured HttpClient.
    ''' </summary>
    Public Sub New(settings As Management.ConfigurationSettings, programKey As DataContracts.ProgramKey, databaseGuid As Guid)
        Me.New(programKey, databaseGuid)
        SetCurrentSettings(settings)
    End Sub
    Public Sub New(programKey As DataContracts.ProgramKey, databaseGuid As Guid)
        Me.New()
        _CurrentProgramKey = programKey
        _CurrentDatabaseGuid = databaseGuid
    End Sub

    Friend Sub New()
        ' ServicePointManager is process-wide, so this replaces the allowed protocols for every
        ' connection in the process, not just this client.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' Url is read here once, so the base address of an existing instance never follows later
        ' changes to Environment or UrlLocal.
        _HttpClient = New HttpClient With {.BaseAddress = New Uri(Url)}
        HttpClient.DefaultRequestHeaders.Accept.Clear()
        HttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    ''' <summary>
    ''' Calls made later pick up the new settings, because every request reads CurrentSettings
    ''' afresh.
    ''' </summary>
    Public Sub SetCurrentSettings(settings As Management.ConfigurationSettings) Implements IWebApiClient.SetCurrentSettings
        _currentSettings = settings
    End Sub

    Private ReadOnly Property HttpClient As HttpClient
        Get
            Return _HttpClient
        End Get
    End Property
    Private _HttpClient As HttpClient = Nothing

    Private ReadOnly Property CurrentProgramKey As ProgramKey
        Get
            Return _CurrentProgramKey
        End Get
    End Property
    Private _CurrentProgramKey As ProgramKey = Nothing

    Private ReadOnly Property CurrentDatabaseGuid As Guid
        Get
            Return _CurrentDatabaseGuid
        End Get
    End Property
    ''' <summary>
    ''' Nothing for a Guid is Guid.Empty, which is what the parameterless constructor leaves in
    ''' place.
    ''' </summary>
    Private _CurrentDatabaseGuid As Guid = Nothing

    ''' <summary>
    ''' Throws until SetCurrentSettings has been called, so an instance built without settings fails
    ''' on every call that reads them.
    ''' </summary>
    Public ReadOnly Property CurrentSettings As Management.ConfigurationSettings Implements IWebApiClient.CurrentSettings
        Get
            If _currentSettings Is Nothing Then Throw New InvalidOperationException("Configuration settings not intialized.")
            Return _currentSettings
        End Get
    End Property
    Private _currentSettings As Management.ConfigurationSettings = Nothing

    ''' <summary>
    ''' Identifies the caller by license key and never reads CurrentSettings, so it works before any
    ''' settings are set.
    ''' </summary>
    Private Function CreateRequestMessage(method As HttpMethod, requestUri As String, licenseKey As String) As HttpRequestMessage
        Dim requestMessage As New HttpRequestMessage(method, requestUri)
        requestMessage.Headers.Add("headersScheme", "maxxLicenseCredentials")
        requestMessage.Headers.Add("programKey", CurrentProgramKey.ToString())
        requestMessage.Headers.Add("databaseId", CurrentDatabaseGuid.ToString())
        requestMessage.Headers.Add("licenseKey", licenseKey)
        Return requestMessage
    End Function
    ''' <summary>
    ''' Reads CurrentSettings three times, so it throws InvalidOperationException when no settings
    ''' have been set.
    ''' </summary>
    Private Function CreateRequestMessage(method As HttpMethod, requestUri As String) As HttpRequestMessage
        Dim requestMessage As New HttpRequestMessage(method, requestUri)
        requestMessage.Headers.Add("headersScheme", "maxxClientCredentials")
        requestMessage.Headers.Add("programKey", CurrentProgramKey.ToString())
        requestMessage.Headers.Add("databaseId", CurrentDatabaseGuid.ToString())
        requestMessage.Headers.Add("siteUrl", CurrentSettings.SharePointURL)
        requestMessage.Headers.Add("tenantName", CurrentSettings.TenantName)
        requestMessage.Headers.Add("clientId", CurrentSettings.ApplicationID)
        Return requestMessage
    End Function

    Public Async Function GetDocumentLibraryNamesAsync() As Threading.Tasks.Task(Of IEnumerable(Of String)) Implements IWebApiClient.GetDocumentLibraryNamesAsync
        ' The Using block disposes the request only after the response has been awaited and read.
        Using requestMessage = CreateRequestMessage(HttpMethod.Get, "Management/GetDocumentLibraryNames")
            Dim responseMessage = Await SendRequestMessageAsync(requestMessage)
            Return Await responseMessage.Content.ReadAsAsync(Of IEnumerable(Of String))
        End Using
    End Function

    Public Async Function GetDocumentLibraryRootFolderNamesAsync() As Threading.Tasks.Task(Of IEnumerable(Of String)) Implements IWebApiClient.GetDocumentLibraryRootFolderNamesAsync
        ' The library name is URL-encoded, so "Shared Documents" is sent as "Shared+Documents".
        Using requestMessage = CreateRequestMessage(HttpMethod.Get, $"Management/GetDocumentLibraryRootFolderNames?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}")
            Dim responseMessage = Await SendRequestMessageAsync(requestMessage)
            Return Await responseMessage.Content.ReadAsAsync(Of IEnumerable(Of String))
        End Using
    End Function

    Public Async Function GetDocumentConversionAvailable(sourceFormat As String, targetFormat As String) As Task(Of Boolean) Implements IWebApiClient.GetDocumentConversionAvailable
        ' Built directly rather than through CreateRequestMessage, so it carries only the
        ' HttpClient's default Accept header. The format strings are inserted as given.
        Using requestMessage As New HttpRequestMessage(HttpMethod.Get, $"Document/GetConversionAvailable?sourceFormat={sourceFormat}&targetFormat={targetFormat}")
            Dim responseMessage As HttpResponseMessage = Await SendRequestMessageAsync(requestMessage)
            Return Await responseMessage.Content.ReadAsAsync(Of Boolean)
        End Using
    End Function

    Public Async Function GetDocumentContent(fileNameExtension As String, documentUniqueId As Guid, targetFormat As String) As Task(Of Byte()) Implements IWebApiClient.GetDocumentContent
        ' Identifies a document already stored in the library by its unique id and leaves Content
        ' unset; ConvertDocumentContent posts to the same endpoint but sends the bytes instead.
        Using requestMessage As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, $"Document/ConvertContent")
            'Content
            Dim requestData As New ConvertDocumentContentRequestData With {
                   .DocumentLibraryName = CurrentSettings.DocumentLibraryName,
                    .DocumentUniqueId = documentUniqueId,
                    .FileNameExtension = fileNameExtension,
                    .TargetFormat = targetFormat
                }
            ' JsonMediaTypeFormatter serializes the request data as JSON through Json.NET.
            requestMessage.Content = New ObjectContent(Of ConvertDocumentContentRequestData)(requestData, New JsonMediaTypeFormatter)

            Dim responseMessage As HttpResponseMessage = Await SendRequestMessageAsync(requestMessage)
            ' The response body is deserialized into a byte array by the formatter that matches
            ' its content type.
            Return Await responseMessage.Content.ReadAsAsync(Of Byte())
        End Using
    End Function

    ''' <summary>
    ''' Sends the document bytes themselves and leaves DocumentUniqueId at its default, so the
    ''' service converts data the caller already holds.
    ''' </summary>
    Public Async Function ConvertDocumentContent(fileNameExtension As String, content As Byte(), targetFormat As String) As Task(Of Byte()) Implements IWebApiClient.ConvertDocumentContent
        Using requestMessage As HttpRequestMessage = CreateRequestMessage(HttpMethod.Post, $"Document/ConvertContent")
            'Content
            Dim requestData As New ConvertDocumentContentRequestData With {
                   .DocumentLibraryName = CurrentSettings.DocumentLibraryName,
                    .Content = content,
                    .FileNameExtension = fileNameExtension,
                    .TargetFormat = targetFormat
                }
            ' Json.NET writes the Content byte array as a base64 string, so the request is about a
            ' third larger than the raw bytes.
            requestMessage.Content = New ObjectContent(Of ConvertDocumentContentRequestData)(requestData, New JsonMediaTypeFormatter)

            Dim responseMessage As HttpResponseMessage = Await SendRequestMessageAsync(requestMessage)
            ' Returns the converted document exactly as the service sends it; any failure status
            ' is left to SendRequestMessageAsync.
            Return Await responseMessage.Content.ReadAsAsync(Of Byte())
        End Using
    End Function

End Class

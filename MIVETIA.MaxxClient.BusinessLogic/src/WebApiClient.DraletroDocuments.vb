' Wraps the server's Produkt, Beleg and Taxonomy endpoints as awaitable calls. Each method builds
' a request with CreateRequestMessage inside a Using block, attaches a JSON body for the POST
' calls, and awaits SendRequestMessageAsync before the request is disposed. The update calls
' return no data, while GetBelegeDocumentsExistsAsync and GetKeywords deserialize the response
' body into their result.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports MIVETIA.Base.ModuleErrorHandler
Imports MIVETIA.MaxxClient.DataContracts

Partial Public Class WebApiClient
    Implements IWebApiClient

#Region "Produkt"
    Public Async Function UpdateOrDeleteProduktInfoAsync(deleteWorxxProduktId As Integer?, deleteFaktArtikelId As Integer?) As Task
        ' The library name is URL-encoded so that spaces or ampersands in it cannot split the
        ' query string. A Nothing id interpolates as an empty string, so its parameter is still
        ' sent without a value, for example deleteWorxxProduktId=&deleteFaktArtikelId=7.
        Using request = CreateRequestMessage(HttpMethod.Get, $"Produkt/UpdateOrDeleteProduktInfo?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}&deleteWorxxProduktId={deleteWorxxProduktId}&deleteFaktArtikelId={deleteFaktArtikelId}")
            Await SendRequestMessageAsync(request)
        End Using
    End Function
#End Region

#Region "Beleg"
    Public Async Function UpdateBelegkreisInfosAsync(data As IEnumerable(Of BelegkreisInfo)) As Task
        Using request = CreateRequestMessage(HttpMethod.Post, $"Beleg/UpdateBelegkreisInfos")
            ' The JSON formatter writes the collection as a JSON array body.
            request.Content = New ObjectContent(Of IEnumerable(Of BelegkreisInfo))(data, New System.Net.Http.Formatting.JsonMediaTypeFormatter())
            Await SendRequestMessageAsync(request)
        End Using
    End Function

    Public Async Function UpdateBelegartInfosAsync(data As IEnumerable(Of BelegartInfo)) As Task
        Using request = CreateRequestMessage(HttpMethod.Post, $"Beleg/UpdateBelegartInfos")
            request.Content = New ObjectContent(Of IEnumerable(Of BelegartInfo))(data, New System.Net.Http.Formatting.JsonMediaTypeFormatter())
            Await SendRequestMessageAsync(request)
        End Using
    End Function

    Public Async Function UpdateBelegInfoAsync(data As BelegInfo) As Task
        Using request = CreateRequestMessage(HttpMethod.Post, $"Beleg/UpdateBelegInfo")
            request.Content = New ObjectContent(Of BelegInfo)(data, New System.Net.Http.Formatting.JsonMediaTypeFormatter())
            Await SendRequestMessageAsync(request)
        End Using
    End Function

    Public Async Function UpdateTitleWorxxBelegeAsync(data As Dictionary(Of Integer, String)) As Task
        Using request = CreateRequestMessage(HttpMethod.Post, $"Beleg/UpdateTitleWorxxBelege")
            ' Integer keys become JSON property names, so the body takes the form {"12":"Title"}.
            request.Content = New ObjectContent(Of Dictionary(Of Integer, String))(data, New System.Net.Http.Formatting.JsonMediaTypeFormatter())
            Await SendRequestMessageAsync(request)
        End Using
    End Function

    Public Async Function GetBelegeDocumentsExistsAsync(data As GetBelegeDocumentsExistsRequestData) As Task(Of Boolean)
        Using request = CreateRequestMessage(HttpMethod.Post, $"Beleg/GetBelegeDocumentsExists")
            request.Content = New ObjectContent(Of GetBelegeDocumentsExistsRequestData)(data, New System.Net.Http.Formatting.JsonMediaTypeFormatter())

            Dim response = Await SendRequestMessageAsync(request)
            ' The body is read as a JSON Boolean while still inside the Using block, before the
            ' request is disposed.
            Return Await response.Content.ReadAsAsync(Of Boolean)
        End Using
    End Function
#End Region

#Region "Taxonomy"
    Public Async Function GetKeywords() As Task(Of IEnumerable(Of Keyword)) Implements IWebApiClient.GetKeywords
        Using request = CreateRequestMessage(HttpMethod.Get, $"Taxonomy/GetKeywords")
            Dim response = Await SendRequestMessageAsync(request)
            ' The JSON array in the body is deserialized into Keyword objects.
            Return Await response.Content.ReadAsAsync(Of IEnumerable(Of Keyword))
        End Using
    End Function
#End Region
End Class

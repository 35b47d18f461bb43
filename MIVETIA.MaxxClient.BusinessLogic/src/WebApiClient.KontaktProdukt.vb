' Wraps the server's Kontakt and Produkt endpoints as async calls on the shared WebApiClient. Each
' method builds a request with CreateRequestMessage, attaches a JSON body or a query string, and
' passes it to SendRequestMessageAsync. Where a value is expected, it then deserializes the
' response content. Most calls read the document library name from CurrentSettings, so that
' setting must be set before they run. The Using blocks dispose each request, and any response
' read here, when the call finishes.
Imports MIVETIA.Base.Common.Network
Imports MIVETIA.MaxxClient.DataContracts
Imports System.Net.Http
Imports System.Net.Http.Formatting

Partial Public Class WebApiClient

#Region "Kontakt"

  Public Async Function UpdateKontaktInfoAsync(data As KontaktInfo) As Task

    ' The library name is URL-encoded so that spaces or an ampersand in it cannot break the query
    ' string. The contact data is sent as JSON in the body.
    Using request = CreateRequestMessage(HttpMethod.Post, $"Kontakt/UpdateKontaktInfoV2?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}")
      request.Content = New ObjectContent(Of KontaktInfo)(data, New JsonMediaTypeFormatter)
      Await SendRequestMessageAsync(request)
    End Using

  End Function

  Public Async Function GetKontaktInfoAsync(
    worxxKontaktId As Integer?, faktAdressenId As Integer?) As Task(Of KontaktInfo)

    ' A Nothing id is formatted as an empty string, giving for example
    ' "worxxKontaktId=&faktAdressenId=42". Unlike every other Kontakt call, this one sends no
    ' document library name.
    Using request = CreateRequestMessage(HttpMethod.Get, $"Kontakt/GetKontaktInfo?worxxKontaktId={worxxKontaktId}&faktAdressenId={faktAdressenId}")
      Using response = Await SendRequestMessageAsync(request)
        ' ReadAsAsync uses the default media type formatters, so a JSON response body is mapped
        ' onto KontaktInfo.
        Return Await response.Content.ReadAsAsync(Of KontaktInfo)
      End Using
    End Using

  End Function

  Public Async Function MergeKontaktAsync(sourceKontakt As KontaktInfo, targetKontakt As KontaktInfo) As Task

    Using request = CreateRequestMessage(HttpMethod.Post, "Kontakt/MergeKontakt")
      ' Here the library name goes in the JSON body together with both contacts, not in the query
      ' string.
      Dim data As New MergeKontaktRequestData With
        {.DocumentLibraryName = CurrentSettings.DocumentLibraryName, .SourceKontakt = sourceKontakt, .TargetKontakt = targetKontakt}
      request.Content = New ObjectContent(Of MergeKontaktRequestData)(data, New JsonMediaTypeFormatter)
      Await SendRequestMessageAsync(request)
    End Using

  End Function

  Public Async Function GetKontaktDocumentsExistsAsync(worxxKontaktId As Integer?, faktAdressenId As Integer?) As Task(Of Boolean)

    Using request = CreateRequestMessage(HttpMethod.Get, $"Kontakt/GetKontaktDocumentsExists?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}&worxxKontaktId={worxxKontaktId}&faktAdressenId={faktAdressenId}")
      Using response = Await SendRequestMessageAsync(request)
        ' The whole response body is read as a single Boolean.
        Return Await response.Content.ReadAsAsync(Of Boolean)
      End Using
    End Using

  End Function

  Public Async Function UpdateOrDeleteKontaktInfoAsync(
    deleteWorxxKontaktId As Integer?, deleteFaktAdressenId As Integer?) As Task

    ' Both ids are optional, and a missing one is sent as an empty query value.
    Using request = CreateRequestMessage(HttpMethod.Get, $"Kontakt/UpdateOrDeleteKontaktInfo?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}&deleteWorxxKontaktId={deleteWorxxKontaktId}&deleteFaktAdressenId={deleteFaktAdressenId}")
      Await SendRequestMessageAsync(request)
    End Using

  End Function

#End Region

#Region "Produkt"

  Public Async Function UpdateProduktInfoAsync(data As ProduktInfo) As Task

    ' Unlike the Kontakt update, no document library name is sent with the product data.
    Using request = CreateRequestMessage(HttpMethod.Post, "Produkt/UpdateProduktInfo")
      request.Content = New ObjectContent(Of ProduktInfo)(data, New JsonMediaTypeFormatter)
      Await SendRequestMessageAsync(request)
    End Using

  End Function

  Public Async Function GetProduktDocumentsExistsAsync(worxxProduktId As Integer?, faktArtikelId As Integer?) As Task(Of Boolean)

    ' Same query shape as GetKontaktDocumentsExistsAsync, with the product and article ids in
    ' place of the contact ids.
    Using request = CreateRequestMessage(HttpMethod.Get, $"Produkt/GetProduktDocumentsExists?documentLibraryName={System.Net.WebUtility.UrlEncode(CurrentSettings.DocumentLibraryName)}&worxxProduktId={worxxProduktId}&faktArtikelId={faktArtikelId}")
      Using response = Await SendRequestMessageAsync(request)
        Return Await response.Content.ReadAsAsync(Of Boolean)
      End Using
    End Using

  End Function

#End Region

End Class

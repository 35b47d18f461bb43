Namespace Global.MIVETIA.MaxxClient.DocumentViewer
    ''' <summary>
    ''' The viewer a file type is shown in. Types without a viewer of their own are converted to
    ''' PDF by the Web API.
    ''' </summary>
    Public Enum DocumentViewType
        None
        PdfView
        EmailView
        ImageView
        TextView
        WebView
    End Enum

    ''' <summary>
    ''' Picks the viewer for a document and builds its view model; the DocumentView shows Content.
    ''' </summary>
    Public Class DocumentViewManager
        Inherits BindingObjectBase

        Public Sub New(webApiClient As IWebApiClient, showThumbnail As Boolean)
            _WebApiClient = webApiClient
            _ShowThumbnail = showThumbnail
        End Sub

        Private ReadOnly _WebApiClient As IWebApiClient
        Public ReadOnly Property WebApiClient As IWebApiClient
            Get
                Return _WebApiClient
            End Get
        End Property

        Private ReadOnly _ShowThumbnail As Boolean
        ''' <summary>Images are shown from their thumbnail instead of the downloaded file.</summary>
        Public ReadOnly Property ShowThumbnail As Boolean
            Get
                Return _ShowThumbnail
            End Get
        End Property

        ''' <summary>The text searched for, which the PDF viewer marks.</summary>
        Public Property CurrentSearchText As String

        Private _content As DocumentContentViewModelBase
        Public ReadOnly Property Content As DocumentContentViewModelBase
            Get
                Return _content
            End Get
        End Property

        Private _isLoading As Boolean
        Public ReadOnly Property IsLoading As Boolean
            Get
                Return _isLoading
            End Get
        End Property

        Private _request As Integer = 0

        ''' <summary>The viewer of a file extension such as ".pdf", in any letter case.</summary>
        Public Shared Function GetDocumentViewType(fileExtension As String) As DocumentViewType
            Select Case If(fileExtension, String.Empty).ToLowerInvariant()
                Case ".pdf"
                    Return DocumentViewType.PdfView
                Case ".msg", ".eml"
                    Return DocumentViewType.EmailView
                Case ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff"
                    Return DocumentViewType.ImageView
                Case ".txt", ".csv", ".log", ".xml", ".json"
                    Return DocumentViewType.TextView
                Case ".htm", ".html"
                    Return DocumentViewType.WebView
                Case Else
                    Return DocumentViewType.None
            End Select
        End Function

        ''' <summary>
        ''' Builds the viewer of the document. A failure is shown in its place; a document shown
        ''' meanwhile wins over one still loading.
        ''' </summary>
        Public Async Sub ShowDocument(document As DocumentItem)
            _request += 1
            Dim request = _request
            SetProperty(_isLoading, True, NameOf(IsLoading))
            Dim result As DocumentContentViewModelBase
            Try
                result = Await CreateContentAsync(document)
                Await result.RefreshContentAsync()
            Catch ex As Exception
                result = New ExceptionViewModel(ex)
            End Try
            If request <> _request Then Return
            SetProperty(_content, result, NameOf(Content))
            SetProperty(_isLoading, False, NameOf(IsLoading))
        End Sub

        Public Sub Clear()
            _request += 1
            SetProperty(_content, Nothing, NameOf(Content))
            SetProperty(_isLoading, False, NameOf(IsLoading))
        End Sub

        Private Async Function CreateContentAsync(document As DocumentItem) As Task(Of DocumentContentViewModelBase)
            Select Case GetDocumentViewType(document.FileExtension)
                Case DocumentViewType.EmailView
                    Return Await EmailViewModel.CreateEmailViewModel(document, Me, CurrentSearchText)
                Case DocumentViewType.ImageView
                    Return Await ImageViewModel.CreateImageViewModel(document, ShowThumbnail)
                Case DocumentViewType.TextView, DocumentViewType.WebView
                    Dim file = Path.ChangeExtension(document.GetDocumentTempFileName(), document.FileExtension)
                    If Not IO.File.Exists(file) Then Await document.DownloadAsync(file)
                    If GetDocumentViewType(document.FileExtension) = DocumentViewType.TextView Then Return TextViewModel.CreateTextViewModel(file)
                    Return New WebViewModel() With {.HtmlFile = file}
                Case Else
                    Return Await PdfViewModel.CreatePdfViewModelAsync(document, Me, CurrentSearchText)
            End Select
        End Function
    End Class
End Namespace

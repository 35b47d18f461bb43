' Loads a document into a PdfDocument for display, either straight from PDF bytes or after
' converting other file types through the WebApiClient of the DocumentViewManager. The shared
' factory loads the content at once, while the Friend constructor only stores a file path and
' assigns RefreshContentDelegate as RefreshDelegate, so loading waits until that delegate runs.
' Converted PDF bytes are cached beside the source as a ".TMP" file and are read back instead of
' converting again whenever that file exists. Conversion throws FileTypeNotSupportedException when
' the server reports the format as unavailable, and FileSizeNotSupportedException when the source
' is over the size limit.
Imports System.IO
Imports System.Threading.Tasks
Imports Patagames.Pdf.Net
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.Exceptions
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.DocumentViewer.DocumentViewManager
Imports System.ComponentModel

Public Class PdfViewModel
    Inherits DocumentContentViewModelBase

#Region "Constants Members"

    Private Const TargetFormat As String = "pdf"

    ''' <summary>
    ''' Checked as 50 * 1024 * 1024 = 52,428,800 bytes; the product fits in Integer.
    ''' </summary>
    Private Const MaxSizeInMB As Integer = 50

#End Region


#Region "Private Members"

    Private _FilePath As String = Nothing
    Private _DocumentViewManager As DocumentViewManager = Nothing
    Private _pdfDocument As PdfDocument = Nothing
    Private _CurrentSearchText As String

#End Region

#Region "Ctor"

    ''' <summary>
    ''' Only stores the search text; the factory then sets PdfDocument through an object
    ''' initializer, so FilePath stays Nothing and the refresh delegate exits at once.
    ''' </summary>
    Private Sub New(currentSearchText As String)
        _CurrentSearchText = currentSearchText
    End Sub

    Friend Sub New(path As String, documentViewManager As DocumentViewManager, currentSearchText As String)
        Me.New(currentSearchText)
        _FilePath = path
        _DocumentViewManager = documentViewManager

        RefreshDelegate = AddressOf RefreshContentDelegate
    End Sub

#End Region

#Region "Properties"

    Private ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    Private ReadOnly Property DocumentViewManager As DocumentViewManager
        Get
            Return _DocumentViewManager
        End Get
    End Property

#End Region

#Region "Private Methods"

    Private Shared Function CheckMaxSizeDocumentConversion(document As DocumentItem) As Boolean
        ' Uses the size reported by the document item, without reading the file; exactly
        ' 52,428,800 bytes still passes.
        Return document.FileSize <= MaxSizeInMB * 1024 * 1024
    End Function

    ''' <summary>
    ''' Reads the real length of the file on disk, for the path-based refresh.
    ''' </summary>
    Private Shared Function CheckMaxSizeDocumentConversion(path As String) As Boolean
        Dim fInfo As New FileInfo(path)
        Return fInfo.Length <= MaxSizeInMB * 1024 * 1024
    End Function

#End Region

#Region "Public Properties"

    Public Property PdfDocument As PdfDocument
        Get
            Return _pdfDocument
        End Get
        Set(value As PdfDocument)
            SetProperty(_pdfDocument, value, "PdfDocument")
        End Set
    End Property

    Public ReadOnly Property CurrentSearchText As String
        Get
            Return _CurrentSearchText
        End Get
    End Property

#End Region

#Region "Methods"

    Private Async Function RefreshContentDelegate() As Task
        ' Skips work when no path is set or a document is already loaded, so repeated refreshes
        ' neither reload nor reconvert.
        If String.IsNullOrEmpty(FilePath) OrElse PdfDocument IsNot Nothing Then Exit Function

        If GetDocumentViewType(Path.GetExtension(FilePath)) = DocumentViewType.PdfView Then
            PdfDocument = PdfDocument.Load(Await FileHelper.ReadAllBytesAsync(FilePath))
        Else
            ' For example "report.docx" is cached as "report.docx.TMP".
            Dim tempFile = $"{FilePath}.TMP"

            If Not File.Exists(tempFile) Then
                'convert

                Dim fileExtension = Path.GetExtension(FilePath)

                ' Availability is checked before size, so an unsupported format reports that error
                ' even for an oversized file.
                Dim isAvailable = Await DocumentViewManager.WebApiClient.GetDocumentConversionAvailable(fileExtension, TargetFormat)
                If Not isAvailable Then
                    Throw New FileTypeNotSupportedException()
                End If

                If Not CheckMaxSizeDocumentConversion(FilePath) Then
                    Throw New FileSizeNotSupportedException()
                End If

                Dim result = Await DocumentViewManager.WebApiClient.ConvertDocumentContent(fileExtension, File.ReadAllBytes(FilePath), TargetFormat)

                ' Written before loading, so the next refresh or factory call finds the cache.
                Await FileHelper.WriteAllBytesAsync(tempFile, result)

                PdfDocument = PdfDocument.Load(result)

            Else
                PdfDocument = PdfDocument.Load(Await FileHelper.ReadAllBytesAsync(tempFile))
            End If

        End If
    End Function

#End Region

#Region "Static Methdos"

    ''' <summary>
    ''' Erzeugt ein pdfviewmodel und initialisiert es mit den daten vom <paramref name="document"/>
    ''' </summary>
    ''' <param name="document">Gibt das document an in dem die information enthalten ist</param>
    ''' <returns>Gibt das neu erstellte pdfviewmodel zurueck</returns>
    Public Shared Async Function CreatePdfViewModelAsync(document As DocumentItem, documentViewManager As DocumentViewManager,
                                                         currentSearchText As String) As Task(Of PdfViewModel)

        ' PDF input is loaded from its bytes directly and no ".TMP" file is written.
        If GetDocumentViewType(document.FileExtension) = DocumentViewType.PdfView Then
            Dim bytes = Await document.GetBytesAsync
            Return New PdfViewModel(currentSearchText) With {.PdfDocument = PdfDocument.Load(bytes.ToArray)}
        Else
            Dim tempFile = $"{document.GetDocumentTempFileName}.TMP"
            Dim bytes As Byte()

            If Not File.Exists(tempFile) Then
                'konvert das dokument

                Dim isAvailable = Await documentViewManager.WebApiClient.GetDocumentConversionAvailable(document.FileExtension, TargetFormat)
                If Not isAvailable Then
                    Throw New FileTypeNotSupportedException()
                End If

                If Not CheckMaxSizeDocumentConversion(document) Then
                    Throw New FileSizeNotSupportedException()
                End If

                ' The cast throws if the item is not a ListItemBase. A positive Id lets the server
                ' convert stored content by UniqueId; Id 0 or below uploads the local bytes,
                ' taking the extension from the creation item's file name.
                If DirectCast(document, ListItemBase).Id > 0 Then
                    bytes = Await documentViewManager.WebApiClient.GetDocumentContent(document.FileExtension, document.UniqueId, TargetFormat)
                Else
                    'document.GetBytesAsync negativ zahlen sind documents mit einem WebApiCreationHandle 
                    bytes = Await documentViewManager.WebApiClient.ConvertDocumentContent(Path.GetExtension(document.DocumentCreationItem.FileName),
                                                                                          (Await document.GetBytesAsync).ToArray, TargetFormat)
                End If

                Await FileHelper.WriteAllBytesAsync(tempFile, bytes)
            Else
                'lade dokument
                bytes = Await FileHelper.ReadAllBytesAsync(tempFile)
            End If

            Return New PdfViewModel(currentSearchText) With {.PdfDocument = PdfDocument.Load(bytes)}

        End If

    End Function

#End Region

End Class

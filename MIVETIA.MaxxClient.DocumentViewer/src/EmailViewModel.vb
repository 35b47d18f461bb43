' Builds the preview for a .msg or .eml email. The message body is extracted to an HTML file, and
' each attachment that was extracted to the same folder becomes an extra entry with a viewer
' chosen by its file type. Nested emails are extracted into numbered subfolders and become
' single-entry EmailViewModels of their own. The constructor then picks a layout: with more than
' one entry it shows tabs and selects the first, which starts that tab's load; with exactly one
' entry it shows that entry alone.
Imports System.Collections.ObjectModel
Imports System.IO
Imports MIVETIA.MaxxClient.Document
Imports MsgReader
Imports MsgReader.Outlook

Public Class EmailViewModel
    Inherits MIVETIA.MaxxClient.DocumentViewer.ViewModel.DocumentContentViewModelBase


    ''' <summary>
    ''' Used for nested emails. The target folder is wiped and recreated each time, so the rename to
    ''' the fixed body file name never collides with an older file.
    ''' </summary>
    Public Shared Function CreateEmailViewModel(path As String, targetFolder As String) As EmailViewModel
        If Directory.Exists(targetFolder) Then Directory.Delete(targetFolder, True)
        Directory.CreateDirectory(targetFolder)
        Dim reader As New MsgReader.Reader
        ' The first path returned by the extraction is taken as the message body and renamed to a
        ' fixed name that callers rely on.
        Dim outfilePath As String = reader.ExtractToFolder(path, targetFolder)(0)
        Dim maxxMailItemFile As String = System.IO.Path.Combine(targetFolder, "_maxx_mailitem.htm")
        File.Move(outfilePath, maxxMailItemFile)
        ' The single entry with an empty header puts the nested email in single-item mode.
        Return New EmailViewModel({New EmailItemViewModel(New WebViewModel() With {.HtmlFile = maxxMailItemFile}, String.Empty)})
    End Function

    ''' <summary>
    ''' Returns attachment file names, which the caller matches against the extracted files. Any
    ''' extension other than ".msg" or ".eml" gives an empty list, and the comparison is
    ''' case-sensitive, so callers pass a lowercased extension.
    ''' </summary>
    Private Shared Function GetAttachments(fileExtension As String, fileNameEmail As String) As IEnumerable(Of String)
        Dim fileNames As New List(Of String)
        If fileExtension.Equals(".msg") Then
            Using document As New Outlook.Storage.Message(fileNameEmail)
                For Each outlookObject In document.Attachments
                    If GetType(Outlook.Storage.Attachment).IsAssignableFrom(outlookObject.GetType) Then
                        Dim attachment As Outlook.Storage.Attachment = outlookObject
                        If Not attachment Is Nothing Then
                            ' Contact photos and hidden attachments are left out of the preview.
                            If attachment.IsContactPhoto = True Then Continue For
                            If attachment.Hidden = True Then Continue For
                            fileNames.Add(attachment.FileName)
                        End If
                    ElseIf GetType(Outlook.Storage.Message).IsAssignableFrom(outlookObject.GetType) Then
                        Dim mailAttachment As Outlook.Storage.Message = outlookObject
                        fileNames.Add(mailAttachment.FileName)
                    End If
                Next
            End Using
        ElseIf fileExtension.Equals(".eml") Then
            Dim document As Mime.Message = Mime.Message.Load(New FileInfo(fileNameEmail))
            For Each attachment As Mime.MessagePart In document.Attachments
                ' Inline parts, such as images in the body, are not offered as separate entries.
                If attachment.IsInline Then Continue For
                fileNames.Add(attachment.FileName)
            Next
        End If
        Return fileNames
    End Function


    Friend Sub New(items As IEnumerable(Of EmailItemViewModel))
        ' Two or more entries become tabs. An empty sequence reaches First below and throws.
        If items.Count > 1 Then
            ' Vorschau für mehrere.
            For Each item As EmailItemViewModel In items
                TabItems.Add(item)
            Next
            ' Selecting the first tab through the property starts its content load.
            Me.SelectedTabItem = TabItems.First

            _TabControlIsVisible = True
        Else
            ' Vorschau für eine einzelne EMail
            _SingleMailItem = items.First
            _SingleMailItemIsVisible = True
        End If
    End Sub

    Public ReadOnly Property TabItems As New ObservableCollection(Of EmailItemViewModel)

    Dim _selectedTabItem As EmailItemViewModel = Nothing
    Public Property SelectedTabItem As EmailItemViewModel
        Get
            Return _selectedTabItem
        End Get
        Set(value As EmailItemViewModel)
            ' SetProperty reports whether the value changed, so choosing the already selected tab
            ' does not reload it.
            If SetProperty(_selectedTabItem, value) Then
                If Not value Is Nothing Then value.RefreshContent()
            End If
        End Set
    End Property


    Dim _SingleMailItem As EmailItemViewModel = Nothing
    Public ReadOnly Property SingleMailItem As EmailItemViewModel
        Get
            Return _SingleMailItem
        End Get
    End Property


    Dim _TabControlIsVisible As Boolean = False
    Public ReadOnly Property TabControlIsVisible As Boolean
        Get
            Return _TabControlIsVisible
        End Get
    End Property


    Dim _SingleMailItemIsVisible As Boolean = False
    Public ReadOnly Property SingleMailItemIsVisible As Boolean
        Get
            Return _SingleMailItemIsVisible
        End Get
    End Property

    ''' <summary>
    ''' Returns the preview for a stored document. The downloaded file and its "Output" folder are
    ''' kept next to the temp file and reused as a cache on later calls.
    ''' </summary>
    Public Shared Async Function CreateEmailViewModel(document As Document.DocumentItem, documentViewManager As DocumentViewManager, currentSearchText As String) As Task(Of EmailViewModel)
        Dim file As String = System.IO.Path.ChangeExtension(document.GetDocumentTempFileName(), document.FileExtension)
        Dim workingDirectory As String = System.IO.Path.GetDirectoryName(file)
        Dim targetFolder As String = System.IO.Path.Combine(workingDirectory, "Output")
        Dim maxxMailItemFile As String = System.IO.Path.Combine(targetFolder, "_maxx_mailitem.htm")

        ' Only a fresh download clears the old extraction, so a new file is never shown with stale
        ' output.
        If Not System.IO.File.Exists(file) Then
            Await document.DownloadAsync(file)
            If Directory.Exists(targetFolder) Then Directory.Delete(targetFolder, True)
        End If

        ' Extraction runs only when no output folder exists. For example, on a second open with
        ' both the file and the folder present, nothing is downloaded or extracted.
        If Not (System.IO.Directory.Exists(targetFolder)) Then
            Directory.CreateDirectory(targetFolder)
            Dim outfilePath As String = (New MsgReader.Reader).ExtractToFolder(file, targetFolder)(0)
            System.IO.File.Move(outfilePath, maxxMailItemFile)
        End If

        Dim emailItemViewModels As New List(Of EmailItemViewModel) From {
                                            New EmailItemViewModel(New WebViewModel() With {.HtmlFile = maxxMailItemFile}, "Nachricht")
                        }

        ' Starts at -1 so that the first nested email goes to "_mailitem0", the next to
        ' "_mailitem1", and so on.
        Dim i As Integer = -1
        For Each attachmentFileName As String In GetAttachments(document.FileExtension.ToLower(), file)
            Dim targetFile As String = System.IO.Path.Combine(targetFolder, attachmentFileName)
            ' An attachment with no matching extracted file gets no entry at all.
            If System.IO.File.Exists(targetFile) Then
                Try
                    Select Case DocumentViewManager.GetDocumentViewType(Path.GetExtension(targetFile))
                        Case DocumentViewType.PdfView
                            emailItemViewModels.Add(New EmailItemViewModel(New PdfViewModel(targetFile, documentViewManager, currentSearchText), attachmentFileName))

                        Case DocumentViewType.EmailView
                            i += 1
                            emailItemViewModels.Add(New EmailItemViewModel(CreateEmailViewModel(targetFile, System.IO.Path.Combine(targetFolder, $"_mailitem{i}")), attachmentFileName))

                        Case DocumentViewType.ImageView
                            emailItemViewModels.Add(New EmailItemViewModel(New ImageViewModel(targetFile), attachmentFileName))

                        Case DocumentViewType.TextView
                            emailItemViewModels.Add(New EmailItemViewModel(TextViewModel.CreateTextViewModel(targetFile), attachmentFileName))

                        ' Unknown types fall back to the PDF viewer.
                        Case Else
                            emailItemViewModels.Add(New EmailItemViewModel(New PdfViewModel(targetFile, documentViewManager, currentSearchText), attachmentFileName))
                    End Select
                Catch ex As Exception
                    emailItemViewModels.Add(New EmailItemViewModel(New ExceptionViewModel(ex), attachmentFileName))
                End Try

            End If
        Next

        ' The message entry is always present, so an email without usable attachments ends in
        ' single-item mode.
        Return New EmailViewModel(emailItemViewModels)

    End Function


End Class

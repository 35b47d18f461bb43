' Holds one entry of an email preview, which is a header text plus the content view model shown
' under it, and tracks whether that content is loading or visible. RefreshContent drives the load:
' it raises DocumentIsLoading, awaits the content's refresh, and on failure puts an
' ExceptionViewModel in place of the content. Whether the load succeeds or fails, the entry ends
' up not loading and visible.
Imports Patagames.Pdf.Net
Imports Patagames.Pdf.Net.Controls.Wpf
Imports MIVETIA.BindingExtensions
Imports MIVETIA.MaxxClient
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class EmailItemViewModel
    Inherits MIVETIA.BindingObjectBase

    Friend Sub New(content As DocumentContentViewModelBase, headerText As String)
        _HeaderText = headerText
        _content = content
    End Sub

    Dim _HeaderText As String = Nothing
    Public ReadOnly Property HeaderText As String
        Get
            Return _HeaderText
        End Get
    End Property

    Dim _content As MIVETIA.MaxxClient.DocumentViewer.ViewModel.DocumentContentViewModelBase = Nothing
    Public ReadOnly Property Content As MIVETIA.MaxxClient.DocumentViewer.ViewModel.DocumentContentViewModelBase
        Get
            Return _content
        End Get
    End Property

    Dim _documentIsLoading As Boolean = False
    Public Property DocumentIsLoading As Boolean
        Get
            Return _documentIsLoading
        End Get
        Set(value As Boolean)
            SetProperty(_documentIsLoading, value)
        End Set
    End Property

    Dim _contentIsVisible As Boolean = False
    Public Property ContentIsVisible As Boolean
        Get
            Return _contentIsVisible
        End Get
        Set(value As Boolean)
            SetProperty(_contentIsVisible, value)
        End Set
    End Property

    ''' <summary>
    ''' Async Sub cannot be awaited by callers, so every failure is caught here; an escaping
    ''' exception would otherwise go unobserved.
    ''' </summary>
    Friend Async Sub RefreshContent()
        Try
            Me.DocumentIsLoading = True
            Await _content.RefreshContentAsync
        Catch ex As Exception
            ' The backing field and the property have different names, so the property name is
            ' passed explicitly to notify bindings on Content.
            SetProperty(_content, New ExceptionViewModel(ex), NameOf(Content))
        Finally
            Me.DocumentIsLoading = False
            ' Set even after a failure, so the error content becomes visible in place of the
            ' document.
            Me.ContentIsVisible = True
        End Try
    End Sub


End Class

Imports System.ComponentModel
Imports MIVETIA.MaxxClient.DocumentViewer

Namespace ViewModel.Document
    ''' <summary>
    ''' The list's preview: shows the one selected document in the document viewer and clears it when
    ''' the selection is not a single document.
    ''' </summary>
    Public Class VorschauViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Follows the list view model: the constructor subscribes to its PropertyChanged, the
        ''' handler drives this view model's own DocumentViewManager, and OnDisposing removes the
        ''' subscription.
        ''' </summary>
        Private ReadOnly _documentListViewModel As DocumentListViewModel

        Public Sub New(ByVal documentListViewModel As DocumentListViewModel)
            _documentListViewModel = documentListViewModel
            Me.DocumentViewManager = New DocumentViewManager(documentListViewModel.WebApiClient, False)
            AddHandler documentListViewModel.PropertyChanged, AddressOf DocumentListViewModel_PropertyChanged
        End Sub

        Public ReadOnly Property DocumentViewManager As DocumentViewManager

        Private Sub DocumentListViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Every other property change of the list is ignored, so only a new selection touches
            ' the viewer.
            If e.PropertyName <> NameOf(DocumentListViewModel.SelectedDocument) Then Return
            ' A Nothing selection clears the viewer instead of leaving the previous document
            ' shown.
            If _documentListViewModel.SelectedDocument Is Nothing Then
                Me.DocumentViewManager.Clear()
            Else
                Me.DocumentViewManager.ShowDocument(_documentListViewModel.SelectedDocument)
            End If
        End Sub

        Protected Overrides Sub OnDisposing()
            ' Without this removal the list view model would keep this preview alive and keep
            ' driving its viewer after disposal.
            RemoveHandler _documentListViewModel.PropertyChanged, AddressOf DocumentListViewModel_PropertyChanged
            MyBase.OnDisposing()
        End Sub
    End Class
End Namespace

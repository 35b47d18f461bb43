Namespace ViewModel.Document
    ''' <summary>
    ''' The paging the grid drives (MaxxDataGrid.AutoPaging): the document list view model's own,
    ''' which loads the next page when the last loaded row is shown.
    ''' </summary>
    Public Class DocumentListAutoPaging
        Implements IAutoPaging

        Private ReadOnly _paging As IAutoPaging

        Public Sub New(ByVal documentListViewModel As DocumentListViewModel)
            _paging = documentListViewModel
        End Sub

        Public ReadOnly Property HasMorePages As Boolean Implements IAutoPaging.HasMorePages
            Get
                Return _paging.HasMorePages
            End Get
        End Property

        Public Sub ItemLoaded(itemIndex As Integer) Implements IAutoPaging.ItemLoaded
            _paging.ItemLoaded(itemIndex)
        End Sub

        Public Sub LoadNextPage() Implements IAutoPaging.LoadNextPage
            _paging.LoadNextPage()
        End Sub
    End Class
End Namespace

' Gives the Boxx properties head a save command. Saving goes from the ListViewModel passed in,
' through its DocumentListViewModel, to the Boxx's current-document save.
Namespace ViewModel.Document
    Public Class BoxxPropertiesViewModel
        Inherits ViewModelBase

        Public Sub New(ByVal ListeViewModel As ListViewModel)
            _ListeViewModel = ListeViewModel

        End Sub

        Private _ListeViewModel As ListViewModel
        Public ReadOnly Property ListeViewModel As ListViewModel
            Get
                Return _ListeViewModel
            End Get
        End Property

        Public Property SaveCommand As New Command(AddressOf SaveDelegate)

        ''' <summary>
        ''' The head of the Boxx properties shows this view model (the current document and its save).
        ''' </summary>
        Public ReadOnly Property BoxxHeadViewModel As BoxxPropertiesViewModel
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Async Sub: the command returns before saving finishes, and any failure of the awaited
        ''' save is caught here and shown to the user.
        ''' </summary>
        Private Async Sub SaveDelegate()
            Try
                Await ListeViewModel.DocumentListViewModel.Boxx.SaveCurrentDocumentAsync()

            Catch ex As Exception
                UIFunction.ShowException(ex)

            End Try
        End Sub

    End Class

End Namespace

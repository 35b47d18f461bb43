
' Holds a DocumentPropertiesViewModel.SaveResult, given at construction, for read-only display in
' an error view.
Namespace ViewModel.Document
Public Class PropertiesErrorViewModel
    Inherits ViewModelBase

    Private _Result As DocumentPropertiesViewModel.SaveResult
    Public ReadOnly Property Result As DocumentPropertiesViewModel.SaveResult
    Get
        Return _Result
    End Get
    End Property

    Public Sub New(Result As DocumentPropertiesViewModel.SaveResult)
        _Result = Result
    End Sub


    ''' <summary>
    ''' OK only closes the view model and leaves Result unchanged.
    ''' </summary>
    Public Property OKCommand As Command = New Command(AddressOf Me.Close)

End Class
End Namespace

Namespace View
    ''' <summary>
    ''' The list of the Boxx pop-up (BoxxPopUpViewModel.BoxxSearchMainViewModel).
    ''' </summary>
    Public Class BoxxSearchMainView
        Inherits MaxxUserControl
    End Class
End Namespace

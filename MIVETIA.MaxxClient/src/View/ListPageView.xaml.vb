Namespace View
    ''' <summary>
    ''' The list page of the list screen (ListMainViewModel.ListPageViewModel).
    ''' </summary>
    Public Class ListPageView
        Inherits MaxxUserControl
    End Class
End Namespace

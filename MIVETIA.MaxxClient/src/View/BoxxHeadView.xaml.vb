Namespace View
    ''' <summary>
    ''' The head of the Boxx properties (BoxxPropertiesViewModel.BoxxHeadViewModel).
    ''' </summary>
    Public Class BoxxHeadView
        Inherits MaxxUserControl
    End Class
End Namespace

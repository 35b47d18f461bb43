Namespace View
    ''' <summary>
    ''' The list's preview pane (VorschauViewModel).
    ''' </summary>
    Public Class VorschauView
        Inherits MaxxUserControl
    End Class
End Namespace

Namespace View
    ''' <summary>
    ''' The search pane of the list screen (ListMainViewModel.FilterageViewModel).
    ''' </summary>
    Public Class FilterageView
        Inherits MaxxUserControl

        Public Sub New()
            ' The view's StaticResources come from the merged styles, so they are merged before loading.
            ThemeManager.GenerateTheme(Me)
            InitializeComponent()
        End Sub
    End Class
End Namespace

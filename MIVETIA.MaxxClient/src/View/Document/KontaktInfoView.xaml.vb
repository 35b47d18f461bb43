Namespace View.Document

    ''' <summary>
    ''' The contact; job actions and status of a live Boxx job bind in XAML.
    ''' </summary>
    Public Class KontaktInfoView
        Public Sub New()
            ' The view's StaticResources come from the merged styles, so they are merged before loading.
            ThemeManager.GenerateTheme(Me)
            InitializeComponent()
        End Sub
    End Class
End Namespace

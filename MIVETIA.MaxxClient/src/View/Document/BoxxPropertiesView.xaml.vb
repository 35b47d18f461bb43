Namespace View.Document

    ''' <summary>
    ''' The Boxx head above the fields of the current document.
    ''' </summary>
    Public Class BoxxPropertiesView
        Inherits MaxxUserControl

        Public Sub New()
            ' The view's StaticResources come from the merged styles, so they are merged before loading.
            ThemeManager.GenerateTheme(Me)
            InitializeComponent()
        End Sub

    End Class
End Namespace

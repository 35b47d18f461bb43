Namespace Global.MIVETIA.MaxxClient.DocumentViewer
    ''' <summary>
    ''' Shows the Content of the DocumentViewManager that is its DataContext, with one template per
    ''' viewer (DocumentView.xaml). The PDF engine's renderer is not part of the stand-in, so a PDF shows a note only.
    ''' The class lies outside the project's root namespace, where a XAML x:Class cannot name it, so the
    ''' view loads its XAML itself.
    ''' </summary>
    Public Class DocumentView
        Inherits UserControl

        Public Sub New()
            Application.LoadComponent(Me, New Uri("/MIVETIA.MaxxClient.DocumentViewer;component/documentview.xaml", UriKind.Relative))
            ' An image is fitted to the space the view gives it.
            Dim presenter = DirectCast(FindName("presenter"), ContentControl)
            AddHandler presenter.SizeChanged, Sub(sender, e)
                                                  Dim image = TryCast(presenter.Content, ImageViewModel)
                                                  If image Is Nothing Then Return
                                                  image.ContainerWidth = e.NewSize.Width
                                                  image.ContainerHeight = e.NewSize.Height
                                              End Sub
        End Sub
    End Class
End Namespace

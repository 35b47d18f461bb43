Namespace POS.Touch
    ''' <summary>
    ''' Attached to the items area of a paged button list: Viewer is its pager (ProduktButtonViewer,
    ''' OptionsButtonViewer, TabletNavigationButtonsViewer, TabletVerkaeuferViewer). Each size change
    ''' of the area hands its size to the pager's SetActualSize, queued on the dispatcher as
    ''' ProduktebereichView does; without a size a pager's page stays empty.
    ''' </summary>
    Public NotInheritable Class PagerSize

        Public Shared ReadOnly ViewerProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Viewer", GetType(Object), GetType(PagerSize), New PropertyMetadata(Nothing, AddressOf OnViewerChanged))

        Public Shared Function GetViewer(Element As DependencyObject) As Object
            Return Element.GetValue(ViewerProperty)
        End Function

        Public Shared Sub SetViewer(Element As DependencyObject, Value As Object)
            Element.SetValue(ViewerProperty, Value)
        End Sub

        Private Shared Sub OnViewerChanged(Element As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim objElement = TryCast(Element, FrameworkElement)
            If objElement Is Nothing Then Exit Sub
            RemoveHandler objElement.SizeChanged, AddressOf OnSizeChanged
            AddHandler objElement.SizeChanged, AddressOf OnSizeChanged
            GroesseSetzen(objElement)
        End Sub

        Private Shared Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
            GroesseSetzen(DirectCast(sender, FrameworkElement))
        End Sub

        Private Shared Sub GroesseSetzen(Element As FrameworkElement)
            Element.Dispatcher.BeginInvoke(New Action(Sub()
                                                          Dim objViewer As Object = GetViewer(Element)
                                                          If objViewer IsNot Nothing AndAlso Element.ActualWidth > 0 Then
                                                              objViewer.SetActualSize(CInt(Element.ActualWidth), CInt(Element.ActualHeight))
                                                          End If
                                                      End Sub))
        End Sub

    End Class
End Namespace

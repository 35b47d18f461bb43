Namespace Global.MIVETIA.MaxxClient.DocumentViewer
    ''' <summary>
    ''' Shows the Content of the DocumentViewManager that is its DataContext, with one template per
    ''' viewer. The PDF engine's renderer is not part of the stand-in, so a PDF shows its size only.
    ''' </summary>
    Public Class DocumentView
        Inherits UserControl

        Private Const Templates As String =
"<ResourceDictionary xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'
  xmlns:vm='clr-namespace:MIVETIA.MaxxClient.DocumentViewer.ViewModel;assembly=MIVETIA.MaxxClient.DocumentViewer'>
  <BooleanToVisibilityConverter x:Key='Visible'/>
  <DataTemplate DataType='{x:Type vm:PdfViewModel}'>
    <TextBlock Margin='8' Text=""{Binding PdfDocument.Content.Length, StringFormat='PDF-Dokument ({0} Bytes)'}""/>
  </DataTemplate>
  <DataTemplate DataType='{x:Type vm:ImageViewModel}'>
    <DockPanel>
      <StackPanel DockPanel.Dock='Top' Orientation='Horizontal'>
        <Button Content='+' Width='24' Command='{Binding ZoomInCommand}'/>
        <Button Content='-' Width='24' Command='{Binding ZoomOutCommand}'/>
        <Button Content='1:1' Width='32' Command='{Binding ZoomResetCommand}'/>
        <Button Content='Einpassen' Command='{Binding ZoomFitCommand}'/>
      </StackPanel>
      <ScrollViewer HorizontalScrollBarVisibility='Auto' VerticalScrollBarVisibility='Auto'>
        <Image Source='{Binding ImageContent}' Width='{Binding WidthWithZoomFactor}' Height='{Binding HeightWithZoomFactor}'/>
      </ScrollViewer>
    </DockPanel>
  </DataTemplate>
  <DataTemplate DataType='{x:Type vm:WebViewModel}'>
    <Frame Source='{Binding HtmlFile}' NavigationUIVisibility='Hidden'/>
  </DataTemplate>
  <DataTemplate DataType='{x:Type vm:TextViewModel}'>
    <TextBox IsReadOnly='True' Text='{Binding Text, Mode=OneWay}' VerticalScrollBarVisibility='Auto' HorizontalScrollBarVisibility='Auto'/>
  </DataTemplate>
  <DataTemplate DataType='{x:Type vm:ExceptionViewModel}'>
    <TextBlock Margin='8' TextWrapping='Wrap' Text='{Binding Message}'/>
  </DataTemplate>
  <DataTemplate DataType='{x:Type vm:EmailViewModel}'>
    <Grid>
      <TabControl ItemsSource='{Binding TabItems}' SelectedItem='{Binding SelectedTabItem}' Visibility='{Binding TabControlIsVisible, Converter={StaticResource Visible}}'>
        <TabControl.ItemTemplate><DataTemplate><TextBlock Text='{Binding HeaderText}'/></DataTemplate></TabControl.ItemTemplate>
        <TabControl.ContentTemplate><DataTemplate><ContentControl Content='{Binding Content}'/></DataTemplate></TabControl.ContentTemplate>
      </TabControl>
      <ContentControl Content='{Binding SingleMailItem.Content}' Visibility='{Binding SingleMailItemIsVisible, Converter={StaticResource Visible}}'/>
    </Grid>
  </DataTemplate>
</ResourceDictionary>"

        Public Sub New()
            Resources.MergedDictionaries.Add(CType(XamlReader.Parse(Templates), ResourceDictionary))
            Dim presenter As New ContentControl()
            presenter.SetBinding(ContentControl.ContentProperty, New Binding(NameOf(DocumentViewManager.Content)))
            Dim loading As New TextBlock With {.Text = "Bitte warten, die Vorschau wird geladen.", .Margin = New Thickness(8)}
            loading.SetBinding(VisibilityProperty, New Binding(NameOf(DocumentViewManager.IsLoading)) With {.Converter = New BooleanToVisibilityConverter()})
            Dim grid As New Grid()
            grid.Children.Add(presenter)
            grid.Children.Add(loading)
            Content = grid
            ' An image is fitted to the space the view gives it.
            AddHandler presenter.SizeChanged, Sub(sender, e)
                                                  Dim image = TryCast(presenter.Content, ImageViewModel)
                                                  If image Is Nothing Then Return
                                                  image.ContainerWidth = e.NewSize.Width
                                                  image.ContainerHeight = e.NewSize.Height
                                              End Sub
        End Sub
    End Class
End Namespace

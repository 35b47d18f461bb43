' Stand-in for the Xceed WPF toolkit's BusyIndicator: shows its content and, while IsBusy, a
' "bitte warten" note over it that blocks input.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Public Class BusyIndicator
    Inherits ContentControl

    Public Shared ReadOnly IsBusyProperty As DependencyProperty = DependencyProperty.Register("IsBusy", GetType(Boolean), GetType(BusyIndicator), New PropertyMetadata(False))

    Shared Sub New()
        Dim template As New ControlTemplate(GetType(BusyIndicator))
        Dim grid As New FrameworkElementFactory(GetType(Grid))
        grid.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
        Dim note As New FrameworkElementFactory(GetType(Border))
        note.SetValue(Border.BackgroundProperty, New Media.SolidColorBrush(Media.Color.FromArgb(&H80, &HFF, &HFF, &HFF)))
        note.SetBinding(UIElement.VisibilityProperty, New Data.Binding("IsBusy") With {.RelativeSource = Data.RelativeSource.TemplatedParent, .Converter = New BooleanToVisibilityConverter()})
        Dim text As New FrameworkElementFactory(GetType(ContentPresenter))
        text.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        text.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        ' The waiting text is fixed in this stub, while the Xceed BusyIndicator takes it from its
        ' BusyContent property.
        text.SetValue(ContentPresenter.ContentProperty, "Bitte warten ...")
        note.AppendChild(text)
        grid.AppendChild(note)
        template.VisualTree = grid
        TemplateProperty.OverrideMetadata(GetType(BusyIndicator), New FrameworkPropertyMetadata(template))
    End Sub

    Public Property IsBusy As Boolean
        Get
            Return CBool(GetValue(IsBusyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsBusyProperty, value)
        End Set
    End Property
End Class

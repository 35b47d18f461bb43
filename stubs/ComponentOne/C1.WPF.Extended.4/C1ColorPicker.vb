' Stand-in for ComponentOne C1.WPF.Extended.4: colour picker, a standard WPF ComboBox of the named
' colours; SelectedColor (bindable both ways) is the chosen one.
Imports System.Windows.Media

Public Class C1ColorPicker
    Inherits ComboBox

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty =
        DependencyProperty.Register("SelectedColor", GetType(Color), GetType(C1ColorPicker),
            New FrameworkPropertyMetadata(Colors.Transparent, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                Sub(d, e) CType(d, C1ColorPicker).SelectedItem = e.NewValue))

    Public Sub New()
        ItemsSource = GetType(Colors).GetProperties().Select(Function(p) CType(p.GetValue(Nothing), Color)).ToList()
    End Sub

    Public Property SelectedColor As Color
        Get
            Return CType(GetValue(SelectedColorProperty), Color)
        End Get
        Set(value As Color)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        If SelectedItem IsNot Nothing Then SelectedColor = CType(SelectedItem, Color)
    End Sub
End Class

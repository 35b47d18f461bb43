' Stand-in for ComponentOne C1.WPF.Extended.4: colour picker, a standard WPF ComboBox of the named
' colours; SelectedColor is the chosen one.
Imports System.Windows.Media

Public Class C1ColorPicker
    Inherits ComboBox

    Public Sub New()
        ItemsSource = GetType(Colors).GetProperties().Select(Function(p) CType(p.GetValue(Nothing), Color)).ToList()
    End Sub

    Public ReadOnly Property SelectedColor As Color
        Get
            Return If(SelectedItem Is Nothing, Colors.Transparent, CType(SelectedItem, Color))
        End Get
    End Property
End Class

' Stand-in for ComponentOne C1.WPF.Extended.4: colour picker, a standard WPF ComboBox of the named
' colours.
Imports System.Windows.Media

Public Class C1ColorPicker
    Inherits ComboBox

    Public Sub New()
        ItemsSource = GetType(Colors).GetProperties().Select(Function(p) CType(p.GetValue(Nothing), Color)).ToList()
    End Sub
End Class

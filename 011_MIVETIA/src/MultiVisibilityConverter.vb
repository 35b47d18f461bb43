' Makes an element visible when at least one of several bound values is a Boolean True, which
' works as a logical OR over the bindings; ConvertBack throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class MultiVisibilityConverter
    Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Entries that are not Booleans never count, so {False, "True"} or an empty array yield
        ' Collapsed.
        For Each cValue In values
            'Wenn überhaupt ein Wert als True gewählt ist, Sichtbarkeit herstellen
            If TypeOf cValue Is Boolean AndAlso CType(cValue, Boolean) = True Then Return Visibility.Visible
        Next
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New System.NotImplementedException
    End Function
End Class

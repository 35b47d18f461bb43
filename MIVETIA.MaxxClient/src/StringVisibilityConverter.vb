' Shows an element only when the bound value is a non-empty string, for one-way bindings.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Data

Public Class StringVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value is treated as a String for the check, so Nothing and "" give Collapsed, while
        ' a single space still counts as text and gives Visible.
        If String.IsNullOrEmpty(value) Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

' Shows an element only when the bound value is not Nothing, for one-way bindings.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Data

''' <summary>
''' Konvertiert den Wert eines Objejtes in Visibility. Null = Collapsed, sonst Visible
''' </summary>
Public Class ObjectVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            ' Only Nothing counts as missing here, so an empty string, zero or False still gives
            ' Visible.
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

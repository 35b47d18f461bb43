' Maps a Boolean to a WPF Visibility with inverted sense, to hide an element while a flag is set,
' and works one way only.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Data

''' <summary>
''' Konvertiert einen Boolean-Wert, stellt True auf Collapsed und False auf Visible
''' </summary>
Public Class BooleanTurnVisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' True gives Collapsed, so the element takes no layout space at all, and False gives
        ' Visible.
        Return If(CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

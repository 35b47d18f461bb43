' Converts between a stored integer color and a WPF Color for bindings.
Imports System.Windows.Data
Imports System.Windows.Media

Namespace POS.Touch

Public Class ColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing = False Then
            ' A null value yields Nothing; otherwise RGBConverter splits the integer into its red,
            ' green and blue channels.
            Dim objColor As MIVETIA.RGBConverter.RGBColor = MIVETIA.RGBConverter.FromInteger(CInt(value))
            Return Color.FromRgb(objColor.Red, objColor.Green, objColor.Blue)
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim objColor As Color = CType(value, Color)
        ' RGB packs the channels as red + green*256 + blue*65536, so blue 255 alone gives
        ' 16711680.
        Return RGB(objColor.R, objColor.G, objColor.B)
    End Function
End Class
End Namespace

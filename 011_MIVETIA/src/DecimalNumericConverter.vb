Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Konvertiert NaN in NULL.
''' </summary>
''' <remarks></remarks>
Public Class DecimalNumericConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then
            ' Non-null values are converted to Double for the NaN test; a non-NaN value
            ' is returned in its original type.
            If Double.IsNaN(CDbl(value)) Then Return Nothing Else Return value
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only a Double NaN becomes Nothing; every other value passes through unchanged.
        If value IsNot Nothing AndAlso GetType(Double).IsAssignableFrom(value.GetType()) AndAlso Double.IsNaN(CDbl(value)) Then Return Nothing
        Return value
    End Function
End Class

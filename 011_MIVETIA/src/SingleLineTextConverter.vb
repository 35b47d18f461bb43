' Shows multi-line text on one line by replacing each Environment.NewLine with a space; values
' that are not strings show as empty text.
Imports System.Globalization
Imports System.Windows.Data

Public Class SingleLineTextConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf value Is String Then Return CType(value, String).Replace(Environment.NewLine, " ") Else Return String.Empty
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Text is passed through unchanged, so text edited in the target is written back with
        ' spaces where the line breaks were.
        Return value
    End Function
End Class

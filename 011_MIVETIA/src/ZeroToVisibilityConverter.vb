Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

''' <summary>
''' Blendet bei Nullwerten für einen text- oder Spinedit die Controls aus oder ein.
''' Interpretiert Textfelder mit "String.Empty" als Null.
''' </summary>
''' <remarks></remarks>
Public Class ZeroToVisibilityConverter : Implements IValueConverter
    ''' <summary>
    ''' Zero of type Decimal, Double, Integer or Long, an empty string and Nothing collapse. Every
    ''' other value stays visible, including a Short zero and a whitespace-only string.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            'Blendet bei Nullwerten für einen text- oder Spinedit die Controls aus oder ein.
            'Interpretiert Textfelder mit "String.Empty" als Null.
            Return Visibility.Collapsed
        ElseIf TypeOf value Is Decimal AndAlso CDec(value) = Decimal.Zero Then
            'Für Preis bedeutet null immer 1 also sichtbar
            If parameter IsNot Nothing AndAlso parameter.ToString.Equals("Preis") Then Return Visibility.Visible
            ' The "Preis" exception applies only to a Decimal zero and only for that exact,
            ' case-sensitive parameter.
            Return Visibility.Collapsed
        ElseIf TypeOf value Is Double AndAlso CDbl(value) = 0 Then
            Return Visibility.Collapsed
        ElseIf TypeOf value Is Integer AndAlso CInt(value) = 0 Then
            Return Visibility.Collapsed
        ElseIf TypeOf value Is Long AndAlso CLng(value) = 0 Then
            Return Visibility.Collapsed
        ElseIf TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)) Then
            Return Visibility.Collapsed
        Else
            Return Visibility.Visible
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

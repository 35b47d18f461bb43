' Divides a percentage by 100 for display; for example, 15D becomes 0.15D.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Konvertiert Prozentangaben in Dezimalzahlen
''' </summary>
''' <remarks></remarks>
Public Class DecimalPercentConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The result starts at 0, so null, Integer, Double or string input all yield 0D rather
        ' than an error; only a boxed Decimal is divided.
        Dim ret As Decimal = 0
        If TypeOf value Is Decimal Then ret = CDec(value) / 100
        Return ret
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return New System.NotImplementedException()
    End Function
End Class

Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Maps a number to a Boolean for a one-way binding; ConvertBack throws, so a two-way binding fails
''' when it writes back.
''' </summary>
Public Class IntegerEnabledConverter : Implements IValueConverter
    ''' <summary>
    ''' CInt rounds halves to even, so 0.5 disables and 1.5 enables; a value it cannot convert, such
    ''' as non-numeric text, throws instead of returning False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only positive numbers enable; zero, negatives and Nothing disable. CInt rounds first, so
        ' 0.4 disables.
        If value IsNot Nothing AndAlso CInt(value) > 0 Then Return True
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New System.NotImplementedException
    End Function
End Class

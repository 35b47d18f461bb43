' Combines several bound results into one Boolean that is False as soon as any of them is a
' Boolean False.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class MultiEnabledConverter
    Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Entries that are not Booleans, such as null or DependencyProperty.UnsetValue, are
        ' skipped, so {True, Nothing} or an empty array still give True.
        For Each cValue In values
            'Wenn ein Converter False meldet, muss auch der Button disabled werden
            If TypeOf cValue Is Boolean AndAlso CType(cValue, Boolean) = False Then Return False
        Next
        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New System.NotImplementedException
    End Function
End Class

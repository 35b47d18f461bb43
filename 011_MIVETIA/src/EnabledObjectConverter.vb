' Maps any non-null value, even False or an empty string, to True and maps null to False;
' ConvertBack throws, so bindings that use it must be one-way.
Imports System.Globalization
Imports System.Windows.Data

Public Class EnabledObjectConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As System.Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Changes to False
        If value Is Nothing Then Return False
        ' True
        Return True
    End Function

    Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New System.NotImplementedException
    End Function

End Class

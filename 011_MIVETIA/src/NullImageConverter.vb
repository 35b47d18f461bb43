Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Lets a binding fall back when its source is Nothing; it treats any value type alike, not only
''' images.
''' </summary>
Public Class NullImageConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Nothing becomes UnsetValue so the binding's FallbackValue or the property default
        ' applies; other values pass through.
        If value Is Nothing Then Return DependencyProperty.UnsetValue
        ' Non-null values are not converted to targetType, so the source must already hold a type
        ' the target property accepts.
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Throws, so this converter suits one-way bindings only.
        Throw New NotImplementedException
    End Function
End Class

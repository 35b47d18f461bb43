' Shows an element only when a bound enum value names one of the members listed in the converter
' parameter.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public Class EnumToVisibilityConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing OrElse Not TypeOf value Is [Enum] Then Return Visibility.Collapsed
        Dim sCurrentState = value.ToString()
        Dim sParameter = parameter.ToString()

        Dim bState = False

        ' The parameter is a comma-separated list compared with value.ToString(), with spaces
        ' trimmed: value Open with parameter "Closed, Open" gives Visible, while null, non-enum
        ' values or no match give Collapsed.
        For Each sParam In sParameter.Split(","c)
            bState = (sCurrentState = sParam.Trim())
            If bState Then Exit For
        Next

        Return If(bState, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

' Shows an element when the bound Boolean is False and collapses it when the value is True or
' null.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class TurnBooleanVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then
            ' CBool accepts Boolean, numeric and "True"/"False" string values, so 0 gives Visible.
            Dim result As Boolean = CBool(value)
            If result = True Then Return Visibility.Collapsed
            If result = False Then Return Visibility.Visible
        End If
        ' A null source collapses the element, the same as True.
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class

' Negates a bound Boolean in both directions, so two-way bindings stay consistent.
Imports System.Globalization
Imports System.Windows.Data

Public Class TurnBooleanConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then
            ' CBool also accepts "True"/"False" strings and numbers, where any non-zero number
            ' counts as True, so 0 gives True; other strings throw InvalidCastException.
            Dim result As Boolean = CBool(value)
            If result = True Then Return False
            If result = False Then Return True
        End If
        ' Null yields False, not True, so an unset source keeps the target off.
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Negates the value on the way back, as Convert does.
        If value IsNot Nothing Then Return Not CBool(value)
        Return value
    End Function
End Class

' Negates a Boolean in both binding directions, because ConvertBack simply calls Convert again.
Imports System.Globalization

Imports System.Windows.Data

Public Class TurnBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing skips the negation and returns False, the same result as a True input.
        If value IsNot Nothing Then
            ' CBool also accepts strings such as "True" and numbers, where any non-zero value
            ' counts as True.
            Dim bValue = CBool(value)
            If bValue Then
                Return False
            ElseIf Not bValue Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Convert(value, targetType, parameter, culture)
    End Function
End Class

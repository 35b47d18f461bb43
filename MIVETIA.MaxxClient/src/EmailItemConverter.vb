' Passes a bound value through in both directions only when it is an EmailItem, and turns
' everything else into Nothing. Convert and ConvertBack apply the same check, so neither the
' binding target nor the source receives an object of another type.
Imports MIVETIA.MaxxClient.Email

Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Konvertiert eine E-Mail in eine E-Mail oder NULL
''' </summary>
Public Class EmailItemConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' IsAssignableFrom on the runtime type also accepts subclasses of EmailItem.
            If GetType(EmailItem).IsAssignableFrom(value.GetType) Then
                Return value
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value IsNot Nothing Then
            If GetType(EmailItem).IsAssignableFrom(value.GetType) Then
                Return value
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

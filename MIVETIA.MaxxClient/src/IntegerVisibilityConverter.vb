' Turns a count-like value into Visibility, showing an element only for positive numbers.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Data

''' <summary>
''' Stellt einen Integer als Visibility dar. Ist der Wert 0 oder Kleiner -> Collapsed, ansonsten Visible
''' </summary>
Public Class IntegerVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If value IsNot Nothing Then
            Try
                ' CInt also converts numeric strings and other number types, so 5 or "5" gives
                ' Visible, while 0 or -1 falls through to Collapsed.
                If CInt(value) > 0 Then
                    Return Visibility.Visible
                End If
            Catch ex As Exception
                ' Values that CInt cannot convert, such as "abc", throw and end up Collapsed
                ' instead of breaking the binding.
                Return Visibility.Collapsed
            End Try
        End If
        Return Visibility.Collapsed

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function


End Class

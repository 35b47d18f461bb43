' Formats Decimal values, or strings holding a number, as text with two decimal places and group
' separators; everything else, including null and any exception, becomes an empty string.
Imports System.Globalization
Imports System.Windows.Data

Public Class DecimalAnzeigeConverter : Implements IValueConverter
    ''' <summary>
    ''' The culture argument is unused; parsing and "N2" follow the current thread culture, so
    ''' 1234.5D shows as "1,234.50" under en-US and as "1.234,50" under de-DE.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value IsNot Nothing Then
                If value.GetType Is GetType(Decimal) Then
                    Dim DeciValue As Decimal
                    If Decimal.TryParse(value.ToString, DeciValue) Then
                        Return DeciValue.ToString("N2")
                    Else
                        Return value.ToString
                    End If
                Else
                    ' Non-Decimal values go through TryCast, so a Double or an Integer becomes
                    ' Nothing here and ends in the empty string at the end.
                    Dim DeciValue As String = TryCast(value, String)
                    Dim deciNum As Decimal
                    If Not String.IsNullOrEmpty(DeciValue) AndAlso Decimal.TryParse(DeciValue, deciNum) Then Return deciNum.ToString("N2")
                End If
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

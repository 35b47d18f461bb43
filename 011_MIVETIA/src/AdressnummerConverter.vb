' Turns an address number into display text for a one-way binding: values that pass IsDigit and
' are below 100000000 show as themselves, larger ones as "Neu", and anything else as "-".
Imports System.Globalization
Imports System.Windows.Data

Public Class AdressnummerConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert


        ' The IsDigit test runs on the text form, so CInt below only sees values that passed it;
        ' for example 4711 is returned unchanged, while 100000000 yields "Neu".
        If value.ToString.IsDigit Then
            If CInt(value) < 100000000 Then
                'Adressnummer ist gesetzt
                Return value
            Else
                'Neuer Datensatz
                Return "Neu"
            End If
        Else
            'Adressnummer wird vom System vergeben, nach Speicherung verfügbar
            Return "-"
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return New NotImplementedException
    End Function

End Class

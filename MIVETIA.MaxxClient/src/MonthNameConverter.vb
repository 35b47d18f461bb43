' Turns month numbers into month names for WPF bindings and for TypeConverter use, and both
' classes call the shared MonthConvert, so they give the same text. MonthConvert returns an empty
' string for Nothing, for unparsable input and for numbers outside 1 to 12, rather than throwing.
Imports System.ComponentModel
Imports System.Globalization

Imports System.Windows.Data

''' <summary>
''' Konvertiert einen Monats-Zahl-Integer-Wert in den Monatsnamen
''' </summary>
Public Class MonthNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return MonthConvert(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException("ConvertBack nicht implementiert")
    End Function

    ''' <summary>
    ''' Konvertiert einen Monats-Zahl-Integer-Wert in den Monatsnamen
    ''' </summary>
    Public Shared Function MonthConvert(value As Object) As String

        If value IsNot Nothing Then

            Dim iMonth = 0

            ' TryParse receives the value as text, so both 4 and "4" are accepted, while 4.5
            ' becomes "4.5", fails to parse and yields an empty string.
            If Integer.TryParse(value, iMonth) Then

                Select Case iMonth

                    Case 1 To 12
                        ' January is fixed to the Austrian form Jänner, and the other months come
                        ' from MonthName in the current culture, so 3 gives the local name of
                        ' March.
                        If iMonth = 1 Then
                            Return "Jänner"
                        Else
                            Return MonthName(iMonth)
                        End If

                    Case Else
                        Return String.Empty
                End Select
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If

    End Function

End Class

''' <summary>
''' Konverter für die Umwandlung von Zahlen (1-12) in Monatsnamen. Realisiert als TypeConverter
''' </summary>
Public Class MonthNameItemConverter
    Inherits TypeConverter

    ''' <summary>
    ''' ConvertTo ignores destinationType and always returns a String.
    ''' </summary>
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        Return MonthNameConverter.MonthConvert(value)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Return MonthNameConverter.MonthConvert(value)
    End Function

End Class

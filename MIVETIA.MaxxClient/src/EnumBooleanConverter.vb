' Binds a set of Boolean controls, such as radio buttons, to one enum property, with the converter
' parameter naming the enum value that each control stands for.
Imports System.Globalization
Imports System.Windows

Imports System.Windows.Data

''' <summary>
''' Konvertiert einen Boolean-Wert in einen enum-Wert
''' </summary>
Public Class EnumBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If parameter.Equals(value) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If CBool(value) Then
            Return [Enum].Parse(targetType, parameter, True)
        Else
            ' UnsetValue leaves the source untouched, so clearing one option does not overwrite
            ' the value another option has just set.
            Return DependencyProperty.UnsetValue
        End If
    End Function
End Class

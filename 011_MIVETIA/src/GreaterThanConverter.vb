' Returns True when the bound value, converted with CInt, is greater than the Cutoff property; the
' binding is one-way.
Imports System.Globalization
Imports System.Windows.Data

Public Class GreaterThanConverter : Implements IValueConverter

    Private m_Cutoff As Integer

    Public Property Cutoff As Integer
        Get
            Return m_Cutoff
        End Get
        Set(value As Integer)
            m_Cutoff = value
        End Set
    End Property

    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CInt rounds and turns null into 0, so with Cutoff 5 a value of 5.6 gives True and null
        ' gives False.
        Return CInt(value) > Cutoff
    End Function

    Private Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

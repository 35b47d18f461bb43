Imports System.Globalization
Imports System.Windows.Data

Namespace POS.Touch
    ''' <summary>
    ''' Boolean to Visibility: True gives TrueValue, False gives FalseValue.
    ''' </summary>
    Public Class BooleanConverter
        Implements IValueConverter

        ''' <summary>
        ''' Shared instance for the usual case: True shows the element and False collapses it, so
        ''' the element takes no layout space.
        ''' </summary>
        Public Shared ReadOnly Property VisibleCollapsedInstance As New BooleanConverter(Visibility.Visible, Visibility.Collapsed)

        Public ReadOnly Property TrueValue As Object
        Public ReadOnly Property FalseValue As Object

        Public Sub New(TrueValue As Object, FalseValue As Object)
            Me.TrueValue = TrueValue
            Me.FalseValue = FalseValue
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Any value that is not a Boolean, including Nothing, gives FalseValue, so an unset
            ' binding gives Collapsed with the shared instance.
            Return If(TypeOf value Is Boolean AndAlso CBool(value), TrueValue, FalseValue)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Gives True only when the value equals TrueValue; any other value, such as Hidden
            ' with the shared instance, maps back to False.
            Return Equals(value, TrueValue)
        End Function

    End Class
End Namespace

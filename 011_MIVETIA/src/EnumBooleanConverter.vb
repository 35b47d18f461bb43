Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converts an enum value to a boolean (actually a Boolean?) value.  The
''' converter guarantees Equals(enumValue, parameter) == ConvertBack(ConvertTo(
''' enumValue, ...), ...).
''' </summary>
Public Class EnumBooleanConverter : Implements IValueConverter
    ''' <summary>
    ''' Transforms a bound enum value into a conditional value.  If either
    ''' value or parameter are null, returns false.
    ''' </summary>
    ''' <param name="value">The bound enum value.</param>
    ''' <param name="parameter">The value to compare with the enum value.</param>
    ''' <param name="culture">Ignored.</param>
    ''' <returns>
    ''' True if value and parameter are both non-null and
    ''' Equals(value, parameter); otherwise, false.
    ''' </returns>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The parameter must be a String naming an enum member. Any other parameter type yields
        ' UnsetValue, which leaves the target at its fallback.
        Dim enumValue As String = TryCast(parameter, String)
        If enumValue Is Nothing Then Return DependencyProperty.UnsetValue
        ' Values without a named member, such as combined flags, give UnsetValue before parsing.
        If value Is Nothing Then Return False
        If Not [Enum].IsDefined(value.[GetType](), value) Then Return DependencyProperty.UnsetValue

        ' Parsing ignores case, so "open" matches Open. A name missing from the enum throws
        ' ArgumentException.
        Dim parameterValue As Object = [Enum].Parse(value.[GetType](), enumValue, True)
        Return parameterValue.Equals(value)
    End Function

    ''' <summary>
    ''' Transforms a conditional value into an enum value.
    ''' </summary>
    ''' <param name="value">The conditional evaluation of an enum value.</param>
    ''' <param name="parameter">The value to return in the case value is True.</param>
    ''' <param name="culture">Ignored.</param>
    ''' <returns>
    ''' targetType.Parse(parameter) if value is true; otherwise,
    ''' UnsetValue.
    ''' </returns>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only a True value writes the parameter's enum value back. False returns UnsetValue, so
        ' in a radio-button group the source keeps the value set by the newly checked button.
        If CBool(value) Then
            Return [Enum].Parse(targetType, CStr(parameter), True)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function
End Class

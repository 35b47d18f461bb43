Namespace Theme
    ''' <summary>
    ''' Colours a text of the closing views by a colour given as text (a colour name or #hex); an empty or unknown
    ''' colour leaves the element's own foreground. Used as a markup extension: {Theme:StringAbschlussColorConverter}.
    ''' </summary>
    Public Class StringAbschlussColorConverter
        Inherits MarkupExtension
        Implements IValueConverter

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Me
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim Farbe = TryCast(value, String)
            If String.IsNullOrWhiteSpace(Farbe) Then Return DependencyProperty.UnsetValue
            Try
                Return New BrushConverter().ConvertFromString(Farbe.Trim())
            Catch ex As FormatException
                Return DependencyProperty.UnsetValue
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class
End Namespace

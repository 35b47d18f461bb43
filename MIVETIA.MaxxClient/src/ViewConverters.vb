Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Text of a label bound as {Binding Path=., Converter=UiResources}: a text value is shown as it is,
''' anything else (the view model) as no text.
''' </summary>
Public Class UiResourcesConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TryCast(value, String), String.Empty)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' True shows, False collapses; ConverterParameter=True turns it round.
''' </summary>
Public Class Bool2VisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim visible As Boolean = value IsNot Nothing AndAlso CBool(value)
        If parameter IsNot Nothing AndAlso CBool(parameter) Then visible = Not visible
        Return If(visible, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' A date as day and time ("dd.MM.yyyy HH:mm"); no date gives no text.
''' </summary>
Public Class DateTimeConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Date Then Return CDate(value).ToString("dd.MM.yyyy HH:mm")
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Status of a closed Boxx job (image or label). The contact info has no job, so it shows none.
''' </summary>
Public Class StatusConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(targetType Is GetType(String), String.Empty, Nothing)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

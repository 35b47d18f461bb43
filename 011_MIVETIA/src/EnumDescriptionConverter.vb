' Shows an enum value as the text of its DescriptionAttribute, or as its member name when it has
' none; GetEnumDescription does the reflection lookup, and Convert only screens and casts the
' input.
Imports System.Globalization
Imports System.Windows.Data
Imports System.ComponentModel

Public Class EnumDescriptionConverter : Implements IValueConverter
    ''' <summary>
    ''' The field is found by the name ToString() returns, so combined flag values such as "A, B" or
    ''' undefined numbers have no field and show as plain ToString() text.
    ''' </summary>
    Private Function GetEnumDescription(enumObj As [Enum]) As String
        Dim fieldInfo = enumObj.[GetType]().GetField(enumObj.ToString())
        If fieldInfo Is Nothing Then Return enumObj.ToString()
        Dim attribArray = fieldInfo.GetCustomAttributes(False)
        Dim attrib = (From a As DescriptionAttribute In attribArray.OfType(Of DescriptionAttribute)() Select a).SingleOrDefault()

        If attrib Is Nothing Then
            Return enumObj.ToString()
        Else
            Return attrib.Description
        End If
    End Function


    Private Function IValueConverter_Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A null value or an empty string shows as empty text, which covers sources not yet set to an enum. Any
        ' other value must be an enum.
        If value Is Nothing OrElse (TypeOf (value) Is String AndAlso String.IsNullOrEmpty(CStr(value))) Then Return String.Empty

        Dim myEnum = DirectCast(value, [Enum])
        Dim description = GetEnumDescription(myEnum)

        Return description
    End Function

    ''' <summary>
    ''' Always yields an empty string, so the enum cannot be written back through this converter.
    ''' </summary>
    Private Function IValueConverter_ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return String.Empty
    End Function
End Class

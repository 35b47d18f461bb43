' Multi-binding converter that reports whether the item shown by a ContentPresenter is the last
' entry of its ItemsControl. The binding must supply exactly three values in this order: the
' ItemsControl, the ContentPresenter and the item count as an Integer.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Data

''' <summary>
''' Prüft ob das aktuelle Item das Letzte ist
''' </summary>
Public Class LastItemConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If TypeOf values(2) Is Integer Then
            Dim iCount As Integer = values(2)
            If values IsNot Nothing AndAlso values.Length = 3 AndAlso iCount > 0 Then
                Dim itemsControl As ItemsControl = TryCast(values(0), ItemsControl)
                Dim contentPresenter As ContentPresenter = TryCast(values(1), ContentPresenter)
                Dim item As Object = contentPresenter.DataContext
                ' For a count of 3, the item at index 2 is compared with the presenter's
                ' DataContext, and the shared Equals also copes with Nothing on either side.
                Return [Equals](itemsControl.Items(iCount - 1), item)
            End If
        End If
        Return DependencyProperty.UnsetValue
    End Function
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

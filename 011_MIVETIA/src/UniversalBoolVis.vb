' Converts between Boolean and Visibility in whichever direction Inverted selects, with Not
' negating the Boolean side; ConvertBack runs the opposite helper from Convert, so two-way
' bindings round-trip.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class UniversalBoolVis
    Implements IValueConverter


    Private _inverted As Boolean = False

    ''' <summary>
    ''' When true, Convert maps a boolean to a Visibility; otherwise it maps a Visibility to a boolean.
    ''' </summary>
    ''' <value><c>true</c> if inverted; otherwise, <c>false</c>.</value>
    Public Property Inverted() As Boolean
        Get
            Return _inverted
        End Get
        Set(ByVal value As Boolean)
            _inverted = value
        End Set
    End Property

    Private _not As Boolean = False

    ''' <summary>
    ''' When true, negates the result of the conversion.
    ''' </summary>
    ''' <value><c>true</c> if not; otherwise, <c>false</c>.</value>
    Public Property [Not]() As Boolean
        Get
            Return _not
        End Get
        Set(ByVal value As Boolean)
            _not = value
        End Set
    End Property

    Private Function VisibilityToBool(ByVal value As Object) As Object
        If (Not(TypeOf value Is Visibility)) Then
            Return DependencyProperty.UnsetValue
        End If

        Dim visValue As Visibility = DirectCast(value, Visibility)
        ' Hidden and Collapsed both count as not visible, so they give False with Not off and True
        ' with Not on; any input that is not a Visibility yields UnsetValue, which tells the
        ' binding that no value was produced.
        Return visValue = Visibility.Visible Xor [Not]
    End Function

    Private Function BoolToVisibility(ByVal value As Object) As Object
        If (Not(TypeOf value Is Boolean)) Then
            Return DependencyProperty.UnsetValue
        End If

        ' For example, with Inverted and Not both True, a bound True gives True Xor True = False
        ' and so Collapsed, while False gives Visible; Hidden is never produced.
        Return If(CBool(value) Xor [Not], Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If (Not Inverted) Then
            Return VisibilityToBool(value)
        Else
            Return BoolToVisibility(value)
        End If
    End Function

    ''' <summary>
    ''' Because ConvertBack swaps the helpers, a Hidden value written back ends up as False, the
    ''' same as Collapsed.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If (Not Inverted) Then
            Return BoolToVisibility(value)
        Else
            Return VisibilityToBool(value)
        End If
    End Function
End Class

' Stand-in for ComponentOne C1.WPF.4: drop-down button, a standard WPF HeaderedContentControl
' whose Content is shown while IsDropDownOpen.

Public Class C1DropDownButton
    Inherits HeaderedContentControl

    Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(C1DropDownButton), New PropertyMetadata(False, AddressOf IsDropDownOpenPropertyChanged))

    Public Shared ReadOnly AutoCloseProperty As DependencyProperty = DependencyProperty.Register("AutoClose", GetType(Boolean), GetType(C1DropDownButton), New PropertyMetadata(True))

    Public Event IsDropDownOpenChanged As EventHandler(Of PropertyChangedEventArgs(Of Boolean))

    ''' <summary>
    ''' Setting IsDropDownOpen here only raises IsDropDownOpenChanged, and this stub shows no popup,
    ''' unlike ComponentOne's button, which opens its drop-down.
    ''' </summary>
    Public Property IsDropDownOpen As Boolean
        Get
            Return CBool(GetValue(IsDropDownOpenProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsDropDownOpenProperty, value)
        End Set
    End Property

    ''' <summary>Whether the drop-down closes once a choice is made.</summary>
    Public Property AutoClose As Boolean
        Get
            Return CBool(GetValue(AutoCloseProperty))
        End Get
        Set(value As Boolean)
            SetValue(AutoCloseProperty, value)
        End Set
    End Property

    Private Shared Sub IsDropDownOpenPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, C1DropDownButton).OnIsDropDownOpenChanged(New PropertyChangedEventArgs(Of Boolean)(CBool(e.OldValue), CBool(e.NewValue)))
    End Sub

    Protected Overridable Sub OnIsDropDownOpenChanged(e As PropertyChangedEventArgs(Of Boolean))
        RaiseEvent IsDropDownOpenChanged(Me, e)
    End Sub
End Class

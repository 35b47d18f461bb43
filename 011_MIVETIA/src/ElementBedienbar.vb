''' <summary>
''' Wraps one element with a Bedienbar flag that starts as True. Setting the flag to a different
''' value raises a property change through OnPropertyChanged, and setting the same value raises
''' nothing.
''' </summary>
Public Class ElementBedienbar(Of T As IObjectBase)
    Inherits ObjectBase

    Private _objElement As T

    Private _booBedienbar As Boolean = True

    Public Sub New(ByVal Element As T)
        _objElement = Element
    End Sub

    Public ReadOnly Property Element() As T
        Get
            Return _objElement
        End Get
    End Property

    Public Property Bedienbar() As Boolean
        Get
            Return _booBedienbar
        End Get
        Set(ByVal value As Boolean)
            If Not _booBedienbar = value Then
                _booBedienbar = value
                OnPropertyChanged("Bedienbar")
            End If
        End Set
    End Property

End Class

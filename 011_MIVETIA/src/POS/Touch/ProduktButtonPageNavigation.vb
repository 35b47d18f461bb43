' Wraps an optional page number that is fixed at construction and derives its display text from
' it: the number itself, or "..." when none was given.
Namespace POS.Touch
Public Class ProduktButtonPageNavigation
    Inherits ObjectBase
    Implements IProduktButtonPageNavigation

    Private _intPageNumber As System.Nullable(Of Integer) = Nothing

    Public Sub New(ByVal PageNumber As Integer?)
        Me._intPageNumber = PageNumber
    End Sub

    Public ReadOnly Property PageNumber As Integer? Implements IProduktButtonPageNavigation.PageNumber
        Get
            Return Me._intPageNumber
        End Get
    End Property

    ''' <summary>
    ''' For example, PageNumber 4 gives "4" and Nothing gives "...". The result is returned by
    ''' assigning to the property name.
    ''' </summary>
    Public ReadOnly Property AnzeigePageNummer As String Implements IProduktButtonPageNavigation.AnzeigePageNummer
        Get
            If Me.PageNumber.HasValue Then
                AnzeigePageNummer = Me.PageNumber.Value.ToString
            Else
                AnzeigePageNummer = "..."
            End If
        End Get
    End Property

End Class
End Namespace

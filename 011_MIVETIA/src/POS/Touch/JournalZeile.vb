' A line of the day-end cash journal that pairs a text with an amount, filled only through the
' constructor.
Namespace POS.Touch
    Public Class JournalZeile
        Inherits ObjectBase
        Implements IJournalZeile

        ''' <summary>
        ''' The Wert argument becomes Betrag; both values are fixed after construction.
        ''' </summary>
        Public Sub New(Text As String, Wert As Decimal)
            _strText = Text
            _decBetrag = Wert
        End Sub

        ReadOnly Property Betrag As Decimal Implements IJournalZeile.Betrag
            Get
                Return _decBetrag
            End Get
        End Property
        Private _decBetrag As Decimal

        ReadOnly Property Text As String Implements IJournalZeile.Text
            Get
                Return _strText
            End Get
        End Property
        Private _strText As String = String.Empty
    End Class
End Namespace

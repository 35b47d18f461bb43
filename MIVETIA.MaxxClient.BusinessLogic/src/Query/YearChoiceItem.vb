' Holds a year and the month its period starts in, and turns them into the label shown for a year
' choice.
Namespace Query
    Public Class YearChoiceItem

        Public Sub New(year As Integer, firstMonth As Integer)
            _Year = year
            _FirstMonth = firstMonth
        End Sub

        Private _Year As Integer
        Public ReadOnly Property Year As Integer
            Get
                Return _Year
            End Get
        End Property

        Private _FirstMonth As Integer
        Public ReadOnly Property FirstMonth As Integer
            Get
                Return _FirstMonth
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A period that starts after January spans two calendar years: Year N with FirstMonth
            ' 7 shows "N/N+1", while FirstMonth 1 shows just N.
            If FirstMonth > 1 Then
                Return $"{Year}/{Year + 1}"
            Else
                Return Year.ToString
            End If
        End Function
    End Class
End Namespace

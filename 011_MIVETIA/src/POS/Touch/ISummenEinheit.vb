Namespace POS.Touch
    ''' <summary>
    ''' Interface von Summe eines Bons / In Tageskasse
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface ISummenEinheit
        Inherits IObjectBase

        Function ToString() As String

        ''' <summary>
        ''' Add takes a Decimal amount; ToString gives the display form of the sum.
        ''' </summary>
        Sub Add(ByVal Amount As Decimal)

    End Interface
End Namespace

Namespace Theme
    ''' <summary>
    ''' One line of the closing views: a payment, a receipt line or a total, with its amount.
    ''' </summary>
    Public Class ZahlungsmittelPositionViewModel
        Public Sub New(Text As String, Betrag As Decimal)
            Me.Text = Text
            Me.Betrag = Betrag
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Betrag As Decimal
    End Class

    ''' <summary>
    ''' The payments' sum line: the receipt total and what is still open.
    ''' </summary>
    Public Class ZahlungsmittelSummeViewModel
        Inherits ZahlungsmittelPositionViewModel

        Public Sub New(Text As String, Betrag As Decimal, OffenerBetrag As Decimal)
            MyBase.New(Text, Betrag)
            Me.OffenerBetrag = OffenerBetrag
        End Sub

        Public ReadOnly Property OffenerBetrag As Decimal
    End Class

    ''' <summary>
    ''' Head of the shown receipt: kind, date, seller and customer.
    ''' </summary>
    Public Class BonKopfViewModel
        Public Sub New(Titel As String, Datum As Date, Verkaeufer As String, Kunde As String)
            Me.Titel = Titel
            Me.Datum = Datum
            Me.Verkaeufer = Verkaeufer
            Me.Kunde = Kunde
        End Sub

        Public ReadOnly Property Titel As String
        Public ReadOnly Property Datum As Date
        Public ReadOnly Property Verkaeufer As String
        Public ReadOnly Property Kunde As String
    End Class

    ''' <summary>
    ''' The shown receipt: its number (with the colour of its state), its lines and its total.
    ''' </summary>
    Public Class BonSummeViewModel
        Public Sub New(Nummer As String, Farbe As String, Positionen As IEnumerable(Of ZahlungsmittelPositionViewModel), Summe As Decimal)
            Me.Nummer = Nummer
            Me.Farbe = Farbe
            Me.Positionen = Positionen.ToList()
            Me.Summe = Summe
        End Sub

        Public ReadOnly Property Nummer As String
        Public ReadOnly Property Farbe As String
        Public ReadOnly Property Positionen As IList(Of ZahlungsmittelPositionViewModel)
        Public ReadOnly Property Summe As Decimal
    End Class
End Namespace

' Keeps a touch-POS receipt's positions and payment rows in two observable collections, each
' exposed read-only, and derives its totals from them. Adding or removing a position, or changing
' a position's Betrag or Menge, reruns SummenBerechnen. Setting RabattArt or RabattSatz also
' reruns it. Setting GesamtSumme recomputes the change row and the amount-open row, which always
' stay as the last two payment rows. In normal entry the position list ends in a new-entry
' placeholder that inserts go in front of; setting Wiederholen drops it. POSBelegFormatter holds
' shared number formatting and parsing helpers and builds the discount caption.
Imports System.Collections.ObjectModel

Namespace POS.Touch
    <System.Runtime.InteropServices.Guid("C1C82E51-B796-45CC-8E7A-E10967E5C417")> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
    Public Class POSBeleg
        Inherits ObjectBase
        Implements IPOSBeleg

#Region "Variablen und Properties"
        ''' <summary>
        ''' AnzahlPositionen, GesamtMenge, GesamtSumme, Zwischensumme and TextRabatt are only
        ''' written by SummenBerechnen; their setters just store the value and raise change
        ''' notifications.
        ''' </summary>
        Private _intAnzahlPositionen As Integer
        Private _decGesamtMenge As Decimal
        Private _decGesamtSumme As Decimal
        ''' <summary>
        ''' After construction the last item is the placeholder POSPosition(True). AddPosition keeps
        ''' it last until Wiederholen removes it.
        ''' </summary>
        Private _objPositionen As New ObservableCollection(Of IPOSPosition)
        ''' <summary>
        ''' Wraps the same list, so callers see every change but can only alter it through
        ''' AddPosition and RemovePosition.
        ''' </summary>
        Private _objPositionenReadOnly As New ReadOnlyObservableCollection(Of IPOSPosition)(_objPositionen)

        Private _intRabattArt As RabattArt = RabattArt.None
        ''' <summary>
        ''' Stored positive, as subtracted in SummenBerechnen. The RabattBetrag getter hands out the
        ''' negated value.
        ''' </summary>
        Private _decRabattBetrag As Decimal
        Private _decRabattSatz As Decimal
        Private _strTextRabatt As String
        Private _decZwischensumme As Decimal

        ''' <summary>
        ''' InitZahlungen appends the change row and the amount-open row. AddZahlung inserts in
        ''' front of them, so they stay the last two entries.
        ''' </summary>
        Private _objZahlungsdaten As New ObservableCollection(Of IZahlungsdaten)
        Private _objZahlungsdatenReadOnly As New ReadOnlyObservableCollection(Of IZahlungsdaten)(_objZahlungsdaten)

        Private _booWiederholen As Boolean = False
        Private _booAusdruckAlsKopie As Boolean = False

        Private _strStornoInfo As String = String.Empty
        Private _booIstStornoBeleg As Boolean = False


        Private _objBelegart As BelegArtType = BelegArtType.None
        Private _strBelegInfo As String = String.Empty


        ''' <summary>
        ''' Counted by SummenBerechnen from Positionen, the new-entry placeholder left out.
        ''' </summary>
        Public Property AnzahlPositionen As Integer Implements IPOSBeleg.AnzahlPositionen
            Get
                Return _intAnzahlPositionen
            End Get
            Set(value As Integer)
                _intAnzahlPositionen = value

                OnPropertyChanged(NameOf(AnzahlPositionen))
            End Set
        End Property

        Public Property GesamtMenge As Decimal Implements IPOSBeleg.GesamtMenge
            Get
                Return _decGesamtMenge
            End Get
            Set(value As Decimal)
                _decGesamtMenge = value

                OnPropertyChanged(NameOf(GesamtMenge))
            End Set
        End Property

        ''' <summary>
        ''' Each new total cascades: it notifies ZahlungsdatenAnzeigen, because the Gutschrift case
        ''' depends on the sign, and it rewrites the change and amount-open rows.
        ''' </summary>
        Public Property GesamtSumme As Decimal Implements IPOSBeleg.GesamtSumme
            Get
                Return _decGesamtSumme
            End Get
            Set(value As Decimal)
                _decGesamtSumme = value

                OnPropertyChanged(NameOf(GesamtSumme))
                OnPropertyChanged(NameOf(ZahlungsdatenAnzeigen))

                OnOffenerBetragChanged()
            End Set
        End Property

        Public ReadOnly Property Positionen As ReadOnlyObservableCollection(Of IPOSPosition) Implements IPOSBeleg.Positionen
            Get
                Return _objPositionenReadOnly
            End Get
        End Property


        Public Property RabattArt As RabattArt Implements IPOSBeleg.RabattArt
            Get
                Return _intRabattArt
            End Get
            Set(value As RabattArt)
                _intRabattArt = value

                OnPropertyChanged(NameOf(RabattArt))
                SummenBerechnen()
            End Set
        End Property

        Public Property RabattBetrag As Decimal Implements IPOSBeleg.RabattBetrag
            Get
                ' Negated for display. A stored discount of 20.00 reads as -20.00.
                Return _decRabattBetrag * -1
            End Get
            Set(value As Decimal)
                _decRabattBetrag = value

                OnPropertyChanged(NameOf(RabattBetrag))
            End Set
        End Property

        Public Property RabattSatz As Decimal Implements IPOSBeleg.RabattSatz
            Get
                Return _decRabattSatz
            End Get
            Set(value As Decimal)
                _decRabattSatz = value

                OnPropertyChanged(NameOf(RabattSatz))
                ' With RabattArt.Betrag this value is the fixed discount amount itself, not a
                ' percentage.
                SummenBerechnen()
            End Set
        End Property

        Public Property TextRabatt As String Implements IPOSBeleg.TextRabatt
            Get
                Return _strTextRabatt
            End Get
            Set(value As String)
                _strTextRabatt = value

                OnPropertyChanged(NameOf(TextRabatt))
            End Set
        End Property


        Public Property Zwischensumme As Decimal Implements IPOSBeleg.Zwischensumme
            Get
                Return _decZwischensumme
            End Get
            Set(value As Decimal)
                _decZwischensumme = value

                OnPropertyChanged(NameOf(Zwischensumme))
            End Set
        End Property

        Public ReadOnly Property ZahlungenVorhanden As Boolean Implements IPOSBeleg.ZahlungenVorhanden
            Get
                ' True as soon as any real payment row exists, whatever its amount. The two fixed
                ' rows never count.
                Return Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType <> ZahlungsmittelType.OffenerBetrag And z.ZahlungsmittelType <> ZahlungsmittelType.Retourgeld).Count > 0
            End Get
        End Property


        Public ReadOnly Property ItemRetourgeld As IZahlungsdaten
            Get
                Return Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Retourgeld).FirstOrDefault
            End Get
        End Property

        Public ReadOnly Property ItemOffenerBetrag As IZahlungsdaten
            Get
                Return Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.OffenerBetrag).FirstOrDefault
            End Get
        End Property


        Public ReadOnly Property Zahlungsdaten As ReadOnlyObservableCollection(Of IZahlungsdaten) Implements IPOSBeleg.Zahlungsdaten
            Get
                Return _objZahlungsdatenReadOnly
            End Get
        End Property

        Public ReadOnly Property OffenerBetrag As Decimal Implements IPOSBeleg.OffenerBetrag
            Get
                ' Example: a total of 47.50 with 20.00 paid gives 27.50. Overpaying by 2.50 gives
                ' -2.50 here; RetourgeldBerechnen turns that into change instead.
                Return (GesamtSumme - GetSummeZahlungen()).Rounded(2)
            End Get
        End Property


        Public Property Wiederholen As Boolean Implements IPOSBeleg.Wiederholen
            Get
                Return _booWiederholen
            End Get
            Set(value As Boolean)
                If SetProperty(_booWiederholen, value, NameOf(Wiederholen)) Then
                    ' Repeat mode has no entry line, so the trailing placeholder is dropped only
                    ' on the switch to True.
                    If value AndAlso _objPositionen.Last.PlatzhalterNeu Then _objPositionen.Remove(_objPositionen.Last)
                End If
            End Set
        End Property


        Public Property AusdruckAlsKopie As Boolean Implements IPOSBeleg.AusdruckAlsKopie
            Get
                Return _booAusdruckAlsKopie
            End Get
            Set(value As Boolean)
                SetProperty(_booAusdruckAlsKopie, value, NameOf(AusdruckAlsKopie))
            End Set
        End Property

        Public Property StornoInfo As String Implements IPOSBeleg.StornoInfo
            Get
                Return _strStornoInfo
            End Get
            Set(value As String)
                SetProperty(_strStornoInfo, value, NameOf(StornoInfo))
            End Set
        End Property

        Public Property IstStornoBeleg As Boolean Implements IPOSBeleg.IstStornoBeleg
            Get
                Return _booIstStornoBeleg
            End Get
            Set(value As Boolean)
                SetProperty(_booIstStornoBeleg, value, NameOf(IstStornoBeleg))
            End Set
        End Property


        Public Property Belegart As BelegArtType Implements IPOSBeleg.Belegart
            Get
                Return _objBelegart
            End Get
            Set(value As BelegArtType)
                If SetProperty(_objBelegart, value, NameOf(Belegart)) Then
                    ' The change row's caption depends on the receipt type, so it is refreshed
                    ' before the display flags are notified.
                    CheckZahlungsdatenZeileRetourgeldText()

                    OnPropertyChanged(NameOf(ZahlungsdatenAnzeigen))
                    OnPropertyChanged(NameOf(ZahlungsdatenAbschlussAusdruckAnzeigen))
                End If
            End Set
        End Property

        Public ReadOnly Property ZahlungsdatenAnzeigen As Boolean Implements IPOSBeleg.ZahlungsdatenAnzeigen
            Get
                Select Case Belegart
                    ' These receipt types hide the payment rows entirely.
                    Case BelegArtType.Lieferschein, BelegArtType.Eigenverbrauch, BelegArtType.Werbungskosten
                        Return False
                    Case BelegArtType.Gutschrift
                        ' A credit note shows payments only while its total is zero or positive.
                        ' At -15.00 they are hidden.
                        If GesamtSumme < Decimal.Zero Then
                            Return False
                        Else
                            Return True
                        End If
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        Public ReadOnly Property ZahlungsdatenAbschlussAusdruckAnzeigen As Boolean Implements IPOSBeleg.ZahlungsdatenAbschlussAusdruckAnzeigen
            Get
                ' Credit notes never show payments on the closing printout, even when
                ' ZahlungsdatenAnzeigen is True.
                If Belegart = BelegArtType.Gutschrift Then
                    Return False
                Else
                    Return ZahlungsdatenAnzeigen
                End If
            End Get
        End Property

        Public Property BelegInfo As String Implements IPOSBeleg.BelegInfo
            Get
                Return _strBelegInfo
            End Get
            Set(value As String)
                SetProperty(_strBelegInfo, value, NameOf(BelegInfo))
            End Set
        End Property
#End Region

#Region "Methoden"
        Public Sub AddPosition(ByVal Position As IPOSPosition) Implements IPOSBeleg.AddPosition
            ' In repeat mode the placeholder was removed, so the position is appended.
            If Me.Wiederholen Then
                _objPositionen.Add(Position)
            Else
                ' Inserting at Count - 1 puts the position just before the placeholder. With [A,
                ' placeholder] the new item lands at index 1 and the placeholder stays last.
                _objPositionen.Insert(_objPositionen.Count - 1, Position)
            End If

            ' Raised after Insert or Add, whose CollectionChanged has already rerun
            ' SummenBerechnen, so handlers see updated totals.
            RaiseEvent PositionAdded(Me, New EventArgs)
        End Sub

        Public Sub RemovePosition(ByVal Position As IPOSPosition) Implements IPOSBeleg.RemovePosition
            ' The CollectionChanged handler unhooks the position and recalculates the totals.
            _objPositionen.Remove(Position)
        End Sub

        Public Sub RemoveZahlungen() Implements IPOSBeleg.RemoveZahlungen
            ' Iterates over a copy, because removing from the observable collection while
            ' enumerating it would throw.
            For Each item In _objZahlungsdaten.ToList
                Select Case item.ZahlungsmittelType
                    Case ZahlungsmittelType.Gutschein
                        If Not Me.Wiederholen Then _objZahlungsdaten.Remove(item)

                    ' Gift card and loyalty redemptions are always kept, and so are the two fixed
                    ' rows (change, amount open). Vouchers are kept only while Wiederholen is set.
                    Case ZahlungsmittelType.GeschenkkarteEinlösen, ZahlungsmittelType.LoyalityEinlösen, ZahlungsmittelType.Retourgeld, ZahlungsmittelType.OffenerBetrag

                    Case Else
                        _objZahlungsdaten.Remove(item)

                End Select
            Next

            ' Removed payments raise the open amount, so the change and amount-open rows are
            ' recomputed.
            OnOffenerBetragChanged()

            OnPropertyChanged(NameOf(ZahlungenVorhanden))
        End Sub

        Private Sub InitZahlungen()
            _objZahlungsdaten.Clear()

            ' The order matters: the change row comes before the amount-open row, and AddZahlung
            ' relies on both being last.
            _objZahlungsdaten.Add(New Zahlungsdaten(Decimal.Zero, "Retourgeld", ZahlungsmittelType.Retourgeld))
            _objZahlungsdaten.Add(New Zahlungsdaten(Decimal.Zero, "Noch zu zahlen", ZahlungsmittelType.OffenerBetrag))
        End Sub

        Public Sub AddZahlung(ByVal Betrag As Decimal, ByVal Text As String, ByVal Type As ZahlungsmittelType) Implements IPOSBeleg.AddZahlung
            'Check auf exist
            Dim objItem As IZahlungsdaten = Me.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = Type).FirstOrDefault

            ' Each payment type has at most one row. A second call for the same type replaces its
            ' amount rather than adding to it.
            If objItem Is Nothing Then
                objItem = New Zahlungsdaten(Betrag, Text, Type)
                ' Count - 2 places the row before the two fixed rows. With [Bar, Retourgeld,
                ' OffenerBetrag], a new row goes to index 1.
                _objZahlungsdaten.Insert(_objZahlungsdaten.Count - 2, objItem)
            Else
                objItem.Betrag = Betrag
            End If

            OnOffenerBetragChanged()

            OnPropertyChanged(NameOf(ZahlungenVorhanden))
        End Sub

        Private Function GetSummeZahlungen() As Decimal
            ' Sums only the real payment rows, so the fixed rows' own amounts never feed back into
            ' the calculation.
            Return Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType <> ZahlungsmittelType.Retourgeld And Not z.ZahlungsmittelType = ZahlungsmittelType.OffenerBetrag).Sum(Function(z) z.Betrag)
        End Function

        Private Sub RetourgeldBerechnen()
            ' Positive means overpaid. For a total of 47.50 and 50.00 paid, the difference is
            ' 2.50.
            Dim decDifferenz As Decimal = GetSummeZahlungen() - Me.GesamtSumme

            ' Overpaid or exact: the change row shows the surplus and nothing remains open. An
            ' exact 47.50 payment gives 0 change and 0 open.
            If decDifferenz >= Decimal.Zero Then
                ItemRetourgeld.Betrag = decDifferenz
                ItemOffenerBetrag.Betrag = Decimal.Zero
            ElseIf decDifferenz < Decimal.Zero Then
                ItemRetourgeld.Betrag = Decimal.Zero
                ' Underpaid: for 20.00 paid against 47.50, the change row is 0 and the open row
                ' gets 27.50, rounded to 2 places through OffenerBetrag.
                ItemOffenerBetrag.Betrag = OffenerBetrag
            End If
        End Sub

        Private Sub OnOffenerBetragChanged()
            ' Both fixed rows are found by type, which depends on InitZahlungen having created
            ' them and on RemoveZahlungen keeping them.
            RetourgeldBerechnen()

            OnPropertyChanged(NameOf(OffenerBetrag))
        End Sub

        Private Sub CheckZahlungsdatenZeileRetourgeldText()
            Dim objItem As IZahlungsdaten = Me.Zahlungsdaten.Where(Function(z) z.ZahlungsmittelType = ZahlungsmittelType.Retourgeld).FirstOrDefault

            ' No action when the change row is absent.
            If objItem IsNot Nothing Then objItem.CheckAnzeigeText(Belegart)
        End Sub
#End Region

#Region "Events"
        Public Event PositionAdded As EventHandler(Of EventArgs) Implements IPOSBeleg.PositionAdded
#End Region

        ''' <summary>
        ''' The totals follow the positions: count and quantity of the lines, the subtotal of their
        ''' amounts, the receipt discount (a percentage of the subtotal rounded to 2 places, or a
        ''' fixed amount) and the total after it.
        ''' </summary>
        Private Sub SummenBerechnen()
            ' The placeholder is excluded from count, quantity and subtotal.
            Dim objPositionen = _objPositionen.Where(Function(p) Not p.PlatzhalterNeu).ToList
            AnzahlPositionen = objPositionen.Count
            GesamtMenge = objPositionen.Sum(Function(p) p.Menge)
            Zwischensumme = objPositionen.Sum(Function(p) p.Betrag)
            ' Zwischensumme has just been set, so a percentage discount is taken from the current
            ' subtotal.
            Select Case _intRabattArt
                Case RabattArt.Prozent
                    ' Example: a subtotal of 200.00 at 10 percent stores 20.00. Reading
                    ' RabattBetrag then gives -20.00, and GesamtSumme becomes 180.00.
                    RabattBetrag = (Zwischensumme * _decRabattSatz / 100).Rounded(2)
                Case RabattArt.Betrag
                    ' A fixed discount is stored unchanged, whatever the subtotal.
                    RabattBetrag = _decRabattSatz
                Case Else
                    RabattBetrag = Decimal.Zero
            End Select
            ' Uses the positive field, not the negated property. This assignment also triggers the
            ' change and open-amount recalculation.
            GesamtSumme = Zwischensumme - _decRabattBetrag
            ' Runs last because the caption's leading sign depends on the new GesamtSumme.
            TextRabatt = POSBelegFormatter.GetRabattText(_intRabattArt, _decRabattSatz, GesamtSumme)
        End Sub

        Private Sub Positionen_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If e.OldItems IsNot Nothing Then
                ' Detaches removed positions so their later edits no longer trigger a
                ' recalculation.
                For Each objPosition As INotifyPropertyChanged In e.OldItems
                    RemoveHandler objPosition.PropertyChanged, AddressOf Position_PropertyChanged
                Next
            End If
            If e.NewItems IsNot Nothing Then
                ' New positions are watched so that edits to their Betrag or Menge update the
                ' totals.
                For Each objPosition As INotifyPropertyChanged In e.NewItems
                    AddHandler objPosition.PropertyChanged, AddressOf Position_PropertyChanged
                Next
            End If
            ' Runs for every add, insert and remove, including the placeholder removal done by
            ' Wiederholen.
            SummenBerechnen()
        End Sub

        Private Sub Position_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only the two properties that feed the sums trigger a recalculation. Other property
            ' changes are ignored.
            If e.PropertyName = "Betrag" OrElse e.PropertyName = "Menge" Then SummenBerechnen()
        End Sub

        Public Sub New()
            ' The placeholder is added before the handler is attached, so construction runs no
            ' recalculation and the placeholder's property changes are not watched.
            _objPositionen.Add(New POSPosition(True))

            ' The payment collection starts with only the change row and the amount-open row, both
            ' at zero.
            InitZahlungen()
            AddHandler _objPositionen.CollectionChanged, AddressOf Positionen_CollectionChanged
        End Sub

    End Class

    ''' <summary>
    ''' Pure static helpers. The private constructor prevents instances.
    ''' </summary>
    Public NotInheritable Class POSBelegFormatter
        ''' <summary>
        ''' Decimal places for quantities and prices, shared across the application. A value of 3
        ''' makes FormatMenge use format "N3".
        ''' </summary>
        Public Shared Property AnzahlKommaMenge As Integer
        Public Shared Property AnzahlKommaPreis As Integer

        Private Sub New()

        End Sub

        Public Shared Function FormatMenge(ByVal Menge As Decimal) As String
            ' A zero quantity shows as an empty cell instead of 0.
            If Menge = 0 Then
                Return String.Empty
            Else
                Return Menge.ToString("N" & AnzahlKommaMenge.ToString)
            End If
        End Function

        ''' <summary>
        ''' A missing price (Nothing) returns an empty string. A price of zero is formatted
        ''' normally.
        ''' </summary>
        Public Shared Function FormatPreis(ByVal Preis As Decimal?) As String
            If Preis.HasValue Then
                Return Preis.Value.ToString("N" & AnzahlKommaPreis.ToString)
            Else
                Return String.Empty
            End If
        End Function

        Public Shared Function FormatRabatt(ByVal RabattSatz As Decimal) As String
            If RabattSatz = 0 Then
                Return String.Empty
            Else
                ' Discounts always show two decimals. Zero gives an empty string, as in
                ' FormatMenge.
                Return RabattSatz.ToString("N2")
            End If
        End Function

        Public Shared Function ToDecimal(ByVal Text As String) As Decimal
            Dim decValue As Decimal

            ' Parses with the current culture. Unparsable text, including empty text, gives 0
            ' rather than an exception.
            If Decimal.TryParse(Text, decValue) Then
                Return decValue
            End If

            Return 0
        End Function

        Public Shared Function ToDecimal(ByVal Text As String, ByVal RundenAnzahlKomma As Integer) As Decimal
            Dim decValue As Decimal

            If Decimal.TryParse(Text, decValue) Then
                ' Same as the single-argument overload, then rounded to the given number of
                ' places. A parse failure still returns an unrounded 0.
                Return decValue.Rounded(RundenAnzahlKomma)
            End If

            Return 0
        End Function


        Public Shared Function GetRabattText(ByVal RabattArt As RabattArt, ByVal RabattSatz As Decimal, ByVal Betrag As Decimal) As String
            ' A zero rate yields Nothing, so no discount caption is shown.
            If Not RabattSatz = Decimal.Zero Then
                Dim objText As New System.Text.StringBuilder(20)

                ' The minus sign appears only while the passed total is zero or positive.
                ' SummenBerechnen passes GesamtSumme.
                If Betrag >= Decimal.Zero Then objText.Append("-")

                ' A percentage discount shows its rate, e.g. rate 10 gives "-10% Rabatt".
                If RabattArt = MIVETIA.POS.Touch.RabattArt.Prozent Then
                    objText.Append(String.Format("{0}% Rabatt", RabattSatz))
                Else
                    ' A fixed-amount discount gets no number in the caption. A positive total
                    ' yields "- Rabatt".
                    objText.Append(" Rabatt")
                End If

                Return objText.ToString
            Else
                Return Nothing
            End If
        End Function
    End Class

End Namespace

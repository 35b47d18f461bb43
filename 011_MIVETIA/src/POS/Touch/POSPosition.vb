Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Markup

Namespace POS.Touch
#Region " POSPosition "
''' <summary>
''' The fixed Guid and ComVisible make the class reachable from COM, and ClassInterfaceType.None
''' means COM callers see it only through the interfaces it implements, such as IPOSPosition.
''' </summary>
<Guid("C81C35DF-2B91-479D-A8A6-A8EDA9BF732B"), ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class POSPosition
  Inherits ObjectBase
  Implements IPOSPosition


  ''' <summary>
  ''' Adds one option line to TextOptionen and adds the option's price to Preis. The sign shown
  ''' matches the effective price: with VorzeichenMinus True and Preis 1.50 the line reads "- Text"
  ''' and Preis drops by 1.50, while with VorzeichenMinus True and Preis -1.50 it reads "+ Text" and
  ''' Preis rises by 1.50.
  ''' </summary>
  Public Sub SetOption(ByVal VorzeichenMinus As Boolean, ByVal Text As String, ByVal Preis As Decimal)


    ' Existing options are kept and the new one goes on a new line, so the options build up one
    ' line per call.
    Dim Options As New System.Text.StringBuilder
    If Not String.IsNullOrEmpty(TextOptionen) Then Options.AppendLine(TextOptionen)
    ' A price of 0 gives "- " when VorzeichenMinus is True and "+ " otherwise, and Preis does not
    ' change.
    If (VorzeichenMinus And Preis >= 0) Or (Not VorzeichenMinus And Preis < 0) Then
      Options.Append("- ")
    Else
      Options.Append("+ ")
    End If

    Options.Append(Text)
    ' The field is written directly rather than through TextOptionen, so only TextAnzeige is
    ' announced here, not TextOptionen itself.
    _strTextOptionen = Options.ToString
    OnPropertyChanged("TextAnzeige")


    Dim OptionenPreis As Decimal = Preis
    If VorzeichenMinus Then OptionenPreis = OptionenPreis * -1

    ' This goes through the Preis setter, so the displayed amount and Betrag are recomputed. While
    ' Preis is still Nothing, the lifted nullable addition leaves it Nothing.
    Me.Preis = Me.Preis + OptionenPreis

  End Sub


#Region " Methods "

  Public Sub New()

  End Sub
  ''' <summary>
  ''' This is the only place the placeholder flag is set, because PlatzhalterNeu is read-only.
  ''' </summary>
  Friend Sub New(ByVal PlatzhalterNeu As Boolean)

    _booPlatzhalterNeu = PlatzhalterNeu

  End Sub
  ''' <summary>
  ''' Called from the Betrag, RabattArt and RabattSatz setters. When Betrag itself changes,
  ''' BetragBerechnen assigns Betrag again, and the recursion stops because the second assignment
  ''' carries the same value and fails the setter's inequality check.
  ''' </summary>
  Private Sub OnRabattChanged()
    OnPropertyChanged("TextRabatt")
    OnPropertyChanged("RabattBetrag")
    BetragBerechnen()
  End Sub
  ''' <summary>
  ''' The line amount after the position discount: a percentage of the displayed amount (rounded
  ''' to 2 places) or a fixed amount, e.g. 10.00 with 10 % gives 9.00. Needs the till settings.
  ''' </summary>
  Private Sub BetragBerechnen()
    ' Without settings, or for a placeholder, Betrag keeps whatever value it last had.
    If EinstellungenKassa Is Nothing OrElse PlatzhalterNeu Then Exit Sub
    Select Case Me.RabattArt
      Case MIVETIA.POS.Touch.RabattArt.Prozent
        ' Only the discount part is rounded before it is subtracted. For example, 10.00 with 12.5
        ' % gives a discount of 1.25 and a Betrag of 8.75.
        Me.Betrag = Me.AnzeigeBetrag - (Me.AnzeigeBetrag * Me.RabattSatz / 100).Rounded(2)
      Case MIVETIA.POS.Touch.RabattArt.Betrag
        ' A fixed discount is subtracted as it stands. Its upper limit is checked only in
        ' RabattValidation, and only in portrait mode.
        Me.Betrag = Me.AnzeigeBetrag - Me.RabattSatz
      ' This also covers RabattArt.None, the default, so with no discount Betrag equals
      ' AnzeigeBetrag.
      Case Else
        Me.Betrag = Me.AnzeigeBetrag
    End Select
  End Sub
  ''' <summary>
  ''' Shared by the Menge, Preis and PreisEinheit setters, because TextMenge, TextRabatt,
  ''' AnzeigeBetrag and RabattBetrag all depend on those three values.
  ''' </summary>
  Private Sub OnMengeOderPreisChanged()

    OnPropertyChanged("TextMenge")
    OnPropertyChanged("TextRabatt")
    OnPropertyChanged("AnzeigeBetrag")
    OnPropertyChanged("RabattBetrag")
    BetragBerechnen()

  End Sub
  ''' <summary>
  ''' Maps the till's rounding setting to decimal places for AnzeigeBetrag: Ganze_Euro gives 0,
  ''' Cent_10 gives 1, and any other value gives 2.
  ''' </summary>
  Private Function GetAnzahlKommaRundung(ByVal Rundung As RundenWert) As Integer
    Select Case Rundung
      Case RundenWert.Ganze_Euro : Return 0
      Case RundenWert.Cent_10 : Return 1
      Case Else : Return 2
    End Select
  End Function
  ''' <summary>
  ''' Does nothing unless this is a placeholder. Betrag is zeroed explicitly because BetragBerechnen
  ''' never runs for placeholders. RabattArt goes back to Prozent here, not to the field's initial
  ''' None.
  ''' </summary>
  Public Sub ResetPlatzhalter() Implements IPOSPosition.ResetPlatzhalter

    If PlatzhalterNeu Then
      NurText = False
      Menge = 1
      Preis = Nothing
      Text = String.Empty
      RabattArt = RabattArt.Prozent
      RabattSatz = 0
      ProduktNummer = String.Empty
      Lagerstand = 0
      DB = 0
      Betrag = 0
    End If

  End Sub
  ''' <summary>
  ''' Runs when NurText becomes True. Menge 0 makes TextMenge empty in both layouts, and the
  ''' position's Text is left as it is.
  ''' </summary>
  Public Sub ClearWerte()

    Menge = 0
    Preis = Nothing
    RabattArt = RabattArt.Prozent
    RabattSatz = 0
    ProduktNummer = String.Empty

  End Sub

#End Region
#Region " Events "

  ''' <summary>
  ''' Raised from the NurText setter only when the value actually changes.
  ''' </summary>
  Public Event NurTextChanged As EventHandler(Of EventArgs) Implements IPOSPosition.NurTextChanged

#End Region
#Region " Props "

  Private _strProduktNummer As String = String.Empty
  Public Property ProduktNummer As String Implements IPOSPosition.ProduktNummer
    Get
      Return _strProduktNummer
    End Get
    Set(value As String)
      ' VB string inequality treats Nothing and the empty string as equal, so assigning Nothing
      ' when the value is empty raises no notification.
      If _strProduktNummer <> value Then
        _strProduktNummer = value
        OnPropertyChanged("ProduktNummer")
      End If
    End Set
  End Property
  Private _decMenge As Decimal
  Public Property Menge As Decimal Implements IPOSPosition.Menge
    Get
      Return _decMenge
    End Get
    Set(value As Decimal)
      ' The recalculation runs only when SetProperty reports a change, which avoids extra
      ' notifications.
      If SetProperty(_decMenge, value, "Menge") Then
        OnMengeOderPreisChanged()
      End If
    End Set
  End Property
  Private _intPosIndex As Integer
  Public Property PosIndex As Integer Implements IPOSPosition.PosIndex
    Get
      Return _intPosIndex
    End Get
    Set(value As Integer)
      SetProperty(_intPosIndex, value, "PosIndex")
    End Set
  End Property
  ''' <summary>
  ''' Unlike most setters here, this one raises PropertyChanged even when the value is the same.
  ''' </summary>
  Private _booPreisVorhanden As Boolean = False
  Public Property PreisVorhanden As Boolean Implements IPOSPosition.PreisVorhanden
    Get
      Return _booPreisVorhanden
    End Get
    Set(value As Boolean)
      _booPreisVorhanden = value
      OnPropertyChanged("PreisVorhanden")
    End Set
  End Property
  ''' <summary>
  ''' Nothing means no price has been entered yet. AnzeigeBetrag then yields 0, and PreisValidation
  ''' rejects it in portrait mode for lines that are not text-only.
  ''' </summary>
  Private _decPreis As Decimal? = Nothing
  <CustomValidation(GetType(POSPosition), "PreisValidation")>
  Public Property Preis As Decimal? Implements IPOSPosition.Preis
    Get
      Return _decPreis
    End Get
    Set(value As Decimal?)
      If SetProperty(_decPreis, value, "Preis") Then
        OnMengeOderPreisChanged()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Acts as a divisor in AnzeigeBetrag. A value of 0 switches to the rounded Menge × Preis
  ''' formula.
  ''' </summary>
  Private _decPreisEinheit As Decimal
  Public Property PreisEinheit As Decimal Implements IPOSPosition.PreisEinheit
    Get
      Return _decPreisEinheit
    End Get
    Set(value As Decimal)
      If SetProperty(_decPreisEinheit, value, "PreisEinheit") Then
        OnMengeOderPreisChanged()
      End If
    End Set
  End Property
  ''' <summary>Für Method-Injection</summary>
  <Undoable(Mode.None)>
  Public Property PreisValue As Decimal Implements IPOSPosition.PreisValue
    Get
      ' Gives a non-nullable view of Preis, with Nothing read as 0.
      If Preis.HasValue Then
        Return Preis.Value
      Else
        Return 0
      End If
    End Get
    Set(value As Decimal)
      ' Writing through Preis means that writing 0 stores a real 0 rather than Nothing.
      Me.Preis = value
      OnPropertyChanged("PreisValue")
    End Set
  End Property
  Private _strText As String
  <CustomValidation(GetType(POSPosition), "TextValidation")>
  Public Property Text As String Implements IPOSPosition.Text
    Get
      Return _strText
    End Get
    Set(value As String)
      ' Text also feeds TextAnzeige, so both are announced together.
      If _strText <> value Then
        _strText = value
        OnPropertyChanged("Text")
        OnPropertyChanged("TextAnzeige")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Gives the position text followed by its option lines on the next line, or just Text when there
  ''' are no options.
  ''' </summary>
  Public ReadOnly Property TextAnzeige As String
    Get
      If Not String.IsNullOrEmpty(Me.TextOptionen) Then
        Dim s As New System.Text.StringBuilder
        s.AppendLine(Me.Text)
        s.Append(Me.TextOptionen)
        Return s.ToString
      Else
        Return Me.Text
      End If
    End Get
  End Property
  Private _strTextOptionen As String = String.Empty
  Public Property TextOptionen As String
    Get
      Return _strTextOptionen
    End Get
    Set(value As String)
      If SetProperty(_strTextOptionen, value, "TextOptionen") Then
        OnPropertyChanged("TextAnzeige")
      End If
    End Set
  End Property
  Private _booNurText As Boolean = False
  Public Property NurText As Boolean Implements IPOSPosition.NurText
    Get
      Return _booNurText
    End Get
    Set(ByVal value As Boolean)
      ' Turning the flag on clears quantity, price, discount and product number. The dependent
      ' tablet flag is announced, and listeners are told through NurTextChanged.
      If SetProperty(_booNurText, value, "NurText") Then
        If value Then Me.ClearWerte()
        OnPropertyChanged("TABLETMengePlusMinusMoeglich")
        RaiseEvent NurTextChanged(Me, New EventArgs)
      End If
    End Set
  End Property
  Private _decBetrag As Decimal
  Public Property Betrag As Decimal Implements IPOSPosition.Betrag
    Get
      Return _decBetrag
    End Get
    Set(value As Decimal)
      ' Betrag is set by BetragBerechnen and by ResetPlatzhalter. Each real change re-announces
      ' the discount texts and triggers one more recalculation, which the inequality check ends.
      If _decBetrag <> value Then
        _decBetrag = value
        OnPropertyChanged("Betrag")
        OnRabattChanged()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Starts as None, so a new position has no discount until ResetPlatzhalter or ClearWerte sets it
  ''' to Prozent.
  ''' </summary>
  Private _intRabattArt As RabattArt = MIVETIA.POS.Touch.RabattArt.None
  Public Property RabattArt As RabattArt Implements IPOSPosition.RabattArt
    Get
      Return _intRabattArt
    End Get
    Set(value As RabattArt)
      If _intRabattArt <> value Then
        _intRabattArt = value
        OnPropertyChanged("RabattArt")
        OnRabattChanged()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Read as a percentage or as a currency amount, depending on RabattArt.
  ''' </summary>
  Private _decRabattSatz As Decimal
  <CustomValidation(GetType(POSPosition), "RabattValidation")>
  Public Property RabattSatz As Decimal Implements IPOSPosition.RabattSatz
    Get
      Return _decRabattSatz
    End Get
    Set(value As Decimal)
      If _decRabattSatz <> value Then
        _decRabattSatz = value
        OnPropertyChanged("RabattSatz")
        OnRabattChanged()
      End If
    End Set
  End Property
  Private _decLagerstand As Decimal
  Public Property Lagerstand As Decimal Implements IPOSPosition.Lagerstand
    Get
      Return _decLagerstand
    End Get
    Set(value As Decimal)
      SetProperty(_decLagerstand, value, "Lagerstand")
    End Set
  End Property
  Private _decDB As Decimal
  Public Property DB As Decimal Implements IPOSPosition.DB
    Get
      Return _decDB
    End Get
    Set(value As Decimal)
      SetProperty(_decDB, value, "DB")
    End Set
  End Property
  Public ReadOnly Property RabattBetrag As Decimal Implements IPOSPosition.RabattBetrag
    Get
      ' This equals Betrag minus the displayed gross amount, so a discount comes out negative. For
      ' example, AnzeigeBetrag 10.00 and Betrag 9.00 give -1.00 (Betrag from BetragBerechnen).
      Return (Me.AnzeigeBetrag - Me.Betrag.Rounded(2)) * -1
    End Get
  End Property
  Private _booPlatzhalterNeu As Boolean = False
  Public ReadOnly Property PlatzhalterNeu As Boolean Implements IPOSPosition.PlatzhalterNeu
    Get
      Return _booPlatzhalterNeu
    End Get
  End Property
  ''' <summary>
  ''' In portrait tablet mode this gives the bare quantity, or empty for zero, text-only or
  ''' placeholder lines. In the other layout, zero gives empty, exactly 1 gives Nothing, and any
  ''' other quantity gives " quantity x price" built by POSBelegFormatter.
  ''' </summary>
  Public ReadOnly Property TextMenge As String Implements IPOSPosition.TextMenge
    Get

      If EinstellungenKassa.TabletModusHochformat Then

        If Me.Menge = 0 Or Me.NurText Or Me.PlatzhalterNeu Then
          Return String.Empty
        Else
          Return Me.Menge.ToString
        End If


      Else

        If Me.Menge = 0 Then
          Return String.Empty
        ElseIf Me.Menge = 1 Then
          Return Nothing
        Else
          Return String.Format(" {0} x {1}", POSBelegFormatter.FormatMenge(Me.Menge), POSBelegFormatter.FormatPreis(Me.Preis))
        End If

      End If


    End Get
  End Property
  ''' <summary>
  ''' The formatting is left entirely to POSBelegFormatter, which is given the discount type, the
  ''' rate and the undiscounted displayed amount.
  ''' </summary>
  Public ReadOnly Property TextRabatt() As String Implements IPOSPosition.TextRabatt
    Get
      Return POSBelegFormatter.GetRabattText(Me.RabattArt, Me.RabattSatz, Me.AnzeigeBetrag)
    End Get
  End Property

  ''' <summary>
  ''' One settings object is shared by every position. BetragBerechnen tolerates Nothing here, but
  ''' TextMenge, AnzeigeBetrag and the validations dereference it.
  ''' </summary>
  Public Shared Property EinstellungenKassa As IEinstellungenKassa
  ''' <summary>
  ''' Quantity times price, before any discount. For example, with PreisEinheit 100, Menge 250 and
  ''' Preis 1.20 the result is 250 × 1.20 / 100 = 3.00. Without a price the result is 0.
  ''' </summary>
  Public ReadOnly Property AnzeigeBetrag As Decimal Implements IPOSPosition.AnzeigeBetrag
    Get

      Dim Ergebnis As Decimal

      If Me.Preis.HasValue Then
        If Me.PreisEinheit <> 0 Then
          Ergebnis = Me.Menge * Me.Preis.Value / PreisEinheit
        Else
          ' Without a price unit, Menge and Preis are first rounded to the decimal places the
          ' receipt formatter uses, so the amount matches what is printed.
          Ergebnis = Me.Menge.Rounded(POSBelegFormatter.AnzahlKommaMenge) * Me.Preis.Value.Rounded(POSBelegFormatter.AnzahlKommaPreis)
        End If
        ' Optional till rounding, for example to whole units or to one decimal place, is applied
        ' before the final rounding to 2 places.
        If EinstellungenKassa.RundenBetrag <> MIVETIA.POS.Touch.RundenWert.None Then
          Ergebnis = Ergebnis.Rounded(GetAnzahlKommaRundung(EinstellungenKassa.RundenBetrag))
        End If
      End If

      Return Ergebnis.Rounded(2)

    End Get
  End Property
  Private _booGeparktePosition As Boolean = False
  Public Property GeparktePosition As Boolean Implements IPOSPosition.GeparktePosition
    Get
      Return _booGeparktePosition
    End Get
    Set(value As Boolean)
      SetProperty(_booGeparktePosition, value, "GeparktePosition")
    End Set
  End Property
  Private _booLieferscheinPosition As Boolean = False
  Public Property LieferscheinPosition As Boolean Implements IPOSPosition.LieferscheinPosition
    Get
      Return _booLieferscheinPosition
    End Get
    Set(value As Boolean)
      SetProperty(_booLieferscheinPosition, value, "LieferscheinPosition")
    End Set
  End Property
  Private _lngKontoID As Int64
  Public Property KontoID As Int64 Implements IPOSPosition.KontoID
    Get
      Return _lngKontoID
    End Get
    Set(value As Int64)
      SetProperty(_lngKontoID, value, "KontoID")
    End Set
  End Property
  Private _booWaagenArtikel As Boolean = False
  Public Property WaagenArtikel As Boolean Implements IPOSPosition.WaagenArtikel
    Get
      Return _booWaagenArtikel
    End Get
    Set(value As Boolean)
      SetProperty(_booWaagenArtikel, value, "WaagenArtikel")
    End Set
  End Property
  ''' <summary>
  ''' The quantity plus/minus buttons apply only to real product lines, so placeholders and
  ''' text-only lines turn them off. NurText's setter announces this property when NurText changes.
  ''' </summary>
  Public ReadOnly Property TABLETMengePlusMinusMoeglich As Boolean Implements IPOSPosition.TABLETMengePlusMinusMoeglich
    Get
      If Me.PlatzhalterNeu Then
        Return False
      ElseIf Me.NurText Then
        Return False
      Else
        Return True
      End If
    End Get
  End Property
  Private _lngProduktID As Int64 = 0
  Public Property ProduktID As Int64 Implements IPOSPosition.ProduktID
    Get
      Return _lngProduktID
    End Get
    Set(value As Int64)
      SetProperty(_lngProduktID, value, "ProduktID")
    End Set
  End Property
  Private _lngArtikelgruppenID As Int64
  Public Property ArtikelgruppenID As Int64 Implements IPOSPosition.ArtikelgruppenID
    Get
      Return _lngArtikelgruppenID
    End Get
    Set(value As Int64)
      SetProperty(_lngArtikelgruppenID, value, "ArtikelgruppenID")
    End Set
  End Property
  Private _lngUntergruppenID As Int64
  Public Property UntergruppenID As Int64 Implements IPOSPosition.UntergruppenID
    Get
      Return _lngUntergruppenID
    End Get
    Set(value As Int64)
      SetProperty(_lngUntergruppenID, value, "UntergruppenID")
    End Set
  End Property

#End Region
#Region " Validation "
  ''' <summary>
  ''' Called through the CustomValidation attribute on Text. An empty text is rejected only in
  ''' portrait tablet mode.
  ''' </summary>
  Public Shared Function TextValidation(value As String, context As ValidationContext) As ValidationResult

    If EinstellungenKassa.TabletModusHochformat AndAlso String.IsNullOrEmpty(value) Then
      Return New ValidationResult("Positionstext ist ein Pflichtfeld!")
    Else
      Return ValidationResult.Success
    End If

  End Function
  ''' <summary>
  ''' The context's ObjectInstance is cast to POSPosition, so this is meant to run only for
  ''' validation of a POSPosition. Text-only lines may have no price.
  ''' </summary>
  Public Shared Function PreisValidation(value As System.Nullable(Of Decimal), context As ValidationContext) As ValidationResult

    If EinstellungenKassa.TabletModusHochformat Then
      Dim Pos As POSPosition = CType(context.ObjectInstance, POSPosition)
      If Not Pos.NurText Then
        If Not value.HasValue Then
          Return New ValidationResult("Preis ist ein Pflichtfeld!")
        End If
      End If
    End If

    Return ValidationResult.Success

  End Function
  ''' <summary>
  ''' Only positive rates in portrait mode are checked. A percentage above 100 fails, and a fixed
  ''' discount above AnzeigeBetrag fails. For example, with AnzeigeBetrag 8.00 a discount of 9 is
  ''' rejected and the message shows 8.00 in "N2" format.
  ''' </summary>
  Public Shared Function RabattValidation(value As Decimal, context As ValidationContext) As ValidationResult

    If EinstellungenKassa.TabletModusHochformat Then
      If value > 0 Then

        Dim Pos As POSPosition = CType(context.ObjectInstance, POSPosition)
        If Pos.RabattArt = MIVETIA.POS.Touch.RabattArt.Prozent Then
          If value > 100 Then Return New ValidationResult("Maximal 100% Rabatt möglich.")
        ElseIf Pos.RabattArt = MIVETIA.POS.Touch.RabattArt.Betrag Then
          If value > Pos.AnzeigeBetrag Then Return New ValidationResult(String.Format("Maximaler Betragsrabatt von {0} zulässig.", Pos.AnzeigeBetrag.ToString("N2")))
        End If

      End If
    End If

    Return ValidationResult.Success

  End Function
#End Region


End Class
#End Region

#Region " KontoAuswahlItem "
''' <summary>
''' An account choice whose values are fixed by the constructor. ToString returns Text, so list
''' controls show the account name.
''' </summary>
Public Class KontoAuswahlItem
  Inherits ObjectBase
  Implements IKontoAuswahlItem


#Region " Methods "
  Public Overrides Function ToString() As String Implements IKontoAuswahlItem.ToString
    Return Me.Text
  End Function
#End Region
#Region " Props "
  Private _lngID As Long
  Public ReadOnly Property ID As Long Implements IKontoAuswahlItem.ID
    Get
      Return _lngID
    End Get
  End Property
  Private _strText As String = String.Empty
  Public ReadOnly Property Text As String Implements IKontoAuswahlItem.Text
    Get
      Return _strText
    End Get
  End Property
  Private _decSteuersatz As Decimal
  Public ReadOnly Property Steuersatz As Decimal Implements IKontoAuswahlItem.Steuersatz
    Get
      Return _decSteuersatz
    End Get
  End Property
  Public ReadOnly Property SteuersatzAnzeige As String Implements IKontoAuswahlItem.SteuersatzAnzeige
    Get
      ' The rate is rounded to 2 places and followed directly by a percent sign.
      Return String.Format("{0}{1}", Me.Steuersatz.Rounded(2), "%")
    End Get
  End Property
  Private _intKontoNummer As Integer
  Public ReadOnly Property KontoNummer As Integer Implements IKontoAuswahlItem.KontoNummer
    Get
      Return _intKontoNummer
    End Get
  End Property

#End Region
#Region " Konstruktor "
  Public Sub New(ByVal ID As Long, ByVal Text As String, ByVal Steuersatz As Decimal, Kontonummer As Integer)
    MyBase.New()
    _lngID = ID
    _strText = Text
    _decSteuersatz = Steuersatz
    _intKontoNummer = Kontonummer
  End Sub
#End Region
End Class
#End Region

#Region " Verkaeufer "
''' <summary>
''' A seller whose ID, name and password are fixed at construction. The quick-park flag and key code
''' can change afterwards and raise notifications.
''' </summary>
Public Class Verkaeufer
  Inherits ObjectBase
  Implements IVerkaeufer

#Region " Konstruktor "
  Public Sub New(ByVal ID As Long, ByVal Name As String, ByVal Kennwort As String)
    MyBase.New()
    _lngID = ID
    _strName = Name
    _strKennwort = Kennwort
  End Sub
#End Region

#Region " IVerkaeufer "
  Private _lngID As Long
  Public ReadOnly Property ID As Long Implements IVerkaeufer.ID
    Get
      Return _lngID
    End Get
  End Property
  Private _strName As String = String.Empty
  Public ReadOnly Property Name As String Implements IVerkaeufer.Name
    Get
      Return _strName
    End Get
  End Property
  Private _strKennwort As String = String.Empty
  Public ReadOnly Property Kennwort As String Implements IVerkaeufer.Kennwort
    Get
      Return _strKennwort
    End Get
  End Property
  Public ReadOnly Property Anzeige As String Implements IVerkaeufer.Anzeige
    Get
      ' Puts the name first and the ID second, padded to at least two digits, so ID 7 shows as
      ' "Name (07)".
      Return String.Format("{1} ({0:00})", Me.ID, Me.Name)
    End Get
  End Property
  Private _booSchnellparkenEnabled As Boolean = True
  Public Property SchnellparkenEnabled As Boolean Implements IVerkaeufer.SchnellparkenEnabled
    Get
      Return _booSchnellparkenEnabled
    End Get
    Set(value As Boolean)
      SetProperty(_booSchnellparkenEnabled, value, "SchnellparkenEnabled")
    End Set
  End Property
  ''' <summary>
  ''' Each seller owns its own settings instance, created when the seller is constructed and exposed
  ''' read-only.
  ''' </summary>
  Private _objEinstellungen As EinstellungenVerkaeufer = New EinstellungenVerkaeufer
  Public ReadOnly Property Einstellungen As IEinstellungenVerkaeufer Implements IVerkaeufer.Einstellungen
    Get
      Return _objEinstellungen
    End Get
  End Property
  Private _strKeyCode As String = String.Empty
  Public Property KeyCode As String Implements IVerkaeufer.KeyCode
    Get
      Return _strKeyCode
    End Get
    Set(value As String)
      SetProperty(_strKeyCode, value, "KeyCode")
    End Set
  End Property
#End Region

End Class
#End Region

#Region " EinstellungenVerkaeufer "

''' <summary>
''' Per-seller permission flags. Each flag except NotizblockEinblenden also raises the single
''' EinstellungChanged event when its value changes, so listeners can react to any permission change
''' in one place.
''' </summary>
Public Class EinstellungenVerkaeufer
  Inherits ObjectBase
  Implements IEinstellungenVerkaeufer

#Region " IEinstellungenVerkaeufer "
  ''' <summary>
  ''' This flag only raises PropertyChanged, not EinstellungChanged.
  ''' </summary>
  Private _booNotizblockEinblenden As Boolean = False
  Public Property NotizblockEinblenden As Boolean Implements IEinstellungenVerkaeufer.NotizblockEinblenden
    Get
      Return _booNotizblockEinblenden
    End Get
    Set(value As Boolean)
      SetProperty(_booNotizblockEinblenden, value, "NotizblockEinblenden")
    End Set
  End Property
  Private _booEinstellungenEnabled As Boolean = True
  Public Property EinstellungenEnabled As Boolean Implements IEinstellungenVerkaeufer.EinstellungenEnabled
    Get
      Return _booEinstellungenEnabled
    End Get
    Set(value As Boolean)
      If SetProperty(_booEinstellungenEnabled, value, "EinstellungenEnabled") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booKonfigmodusEnabled As Boolean = True
  Public Property KonfigmodusEnabled As Boolean Implements IEinstellungenVerkaeufer.KonfigmodusEnabled
    Get
      Return _booKonfigmodusEnabled
    End Get
    Set(value As Boolean)
      If SetProperty(_booKonfigmodusEnabled, value, "KonfigmodusEnabled") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booLieferscheineEnabled As Boolean = True
  Public Property LieferscheineEnabled As Boolean Implements IEinstellungenVerkaeufer.LieferscheineEnabled
    Get
      Return _booLieferscheineEnabled
    End Get
    Set(value As Boolean)
      If SetProperty(_booLieferscheineEnabled, value, "LieferscheineEnabled") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booGeparkteBonsLoeschenEnabled As Boolean = True
  Public Property GeparkteBonsLoeschenEnabled As Boolean Implements IEinstellungenVerkaeufer.GeparkteBonsLoeschenEnabled
    Get
      Return _booGeparkteBonsLoeschenEnabled
    End Get
    Set(value As Boolean)
      If SetProperty(_booGeparkteBonsLoeschenEnabled, value, "GeparkteBonsLoeschenEnabled") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booKassenladeEnabled As Boolean = True
  Public Property KassenladeEnabled As Boolean Implements IEinstellungenVerkaeufer.KassenladeEnabled
    Get
      Return _booKassenladeEnabled
    End Get
    Set(value As Boolean)
      If SetProperty(_booKassenladeEnabled, value, "KassenladeEnabled") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booDeckungsbeitragVisible As Boolean = True
  Public Property DeckungsbeitragVisible As Boolean Implements IEinstellungenVerkaeufer.DeckungsbeitragVisible
    Get
      Return _booDeckungsbeitragVisible
    End Get
    Set(value As Boolean)
      If SetProperty(_booDeckungsbeitragVisible, value, "DeckungsbeitragVisible") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booTagesjournalErlaubt As Boolean = False
  Public Property TagesjournalErlaubt As Boolean Implements IEinstellungenVerkaeufer.TagesjournalErlaubt
    Get
      Return _booTagesjournalErlaubt
    End Get
    Set(value As Boolean)
      If SetProperty(_booTagesjournalErlaubt, value, "TagesjournalErlaubt") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booWechselgeldEingabeErlaubt As Boolean = False
  Public Property WechselgeldEingabeErlaubt As Boolean Implements IEinstellungenVerkaeufer.WechselgeldEingabeErlaubt
    Get
      Return _booWechselgeldEingabeErlaubt
    End Get
    Set(value As Boolean)
      If SetProperty(_booWechselgeldEingabeErlaubt, value, "WechselgeldEingabeErlaubt") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booBarEinlagenAusgaben As Boolean = False
  Public Property BarEinlagenAusgaben As Boolean Implements IEinstellungenVerkaeufer.BarEinlagenAusgaben
    Get
      Return _booBarEinlagenAusgaben
    End Get
    Set(value As Boolean)
      If SetProperty(_booBarEinlagenAusgaben, value, "BarEinlagenAusgaben") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
  Private _booAusgabeWertgutscheinErlaubt As Boolean = False
  Public Property AusgabeWertgutscheinErlaubt As Boolean Implements IEinstellungenVerkaeufer.AusgabeWertgutscheinErlaubt
    Get
      Return _booAusgabeWertgutscheinErlaubt
    End Get
    Set(value As Boolean)
      If SetProperty(_booAusgabeWertgutscheinErlaubt, value, "AusgabeWertgutscheinErlaubt") Then
        EinstellungenChanged()
      End If
    End Set
  End Property
#End Region

#Region " Methods "
  Public Event EinstellungChanged As EventHandler(Of EventArgs) Implements IEinstellungenVerkaeufer.EinstellungChanged
  ''' <summary>
  ''' Gathers the permission setters' notifications into one event, sent without any detail about
  ''' which flag changed.
  ''' </summary>
  Private Sub EinstellungenChanged()
    RaiseEvent EinstellungChanged(Me, New EventArgs)
  End Sub
#End Region
End Class
#End Region

#Region " POSBelegInfo "
''' <summary>
''' A read-only summary of a stored receipt for lists, with selectable and cancellation flags that
''' raise notifications.
''' </summary>
Public Class POSBelegInfo
  Inherits ObjectBase
  Implements IPOSBelegInfo

#Region " Methods "

  Public Event AuswahlChanged As EventHandler(Of EventArgs) Implements IPOSBelegInfo.AuswahlChanged


#End Region
#Region " Props "

  Private _lngBelegID As Int64 = 0
  Public ReadOnly Property BelegID As Int64 Implements IPOSBelegInfo.BelegID
    Get
      Return _lngBelegID
    End Get
  End Property
  Private _datDatum As Date
  Public ReadOnly Property Datum As Date Implements IPOSBelegInfo.Datum
    Get
      Return _datDatum
    End Get
  End Property
  Private _decGesamtSumme As Decimal = 0
  Public ReadOnly Property GesamtSumme As Decimal Implements IPOSBelegInfo.GesamtSumme
    Get
      Return _decGesamtSumme
    End Get
  End Property
  Private _strKunde As String = Nothing
  Public ReadOnly Property Kunde As String Implements IPOSBelegInfo.Kunde
    Get
      Return _strKunde
    End Get
  End Property
  Private _strNummer As String = String.Empty
  Public ReadOnly Property Nummer As String Implements IPOSBelegInfo.Nummer
    Get
      Return _strNummer
    End Get
  End Property
  Private _booAuswahl As Boolean = False
  Public Property Auswahl As Boolean Implements IPOSBelegInfo.Auswahl
    Get
      Return _booAuswahl
    End Get
    Set(ByVal value As Boolean)
      ' AuswahlChanged fires only on a real change, so setting the same selection again stays
      ' quiet.
      If SetProperty(_booAuswahl, value, "Auswahl") Then
        RaiseEvent AuswahlChanged(Me, New EventArgs)
      End If
    End Set
  End Property
  Private _booBereitsStorniert As Boolean = False
  Public Property BereitsStorniert As Boolean Implements IPOSBelegInfo.BereitsStorniert
    Get
      Return _booBereitsStorniert
    End Get
    Set(value As Boolean)
      SetProperty(_booBereitsStorniert, value, "BereitsStorniert")
    End Set
  End Property
  Private _booIstStornoBeleg As Boolean = False
  Public Property IstStornoBeleg As Boolean Implements IPOSBelegInfo.IstStornoBeleg
    Get
      Return _booIstStornoBeleg
    End Get
    Set(value As Boolean)
      SetProperty(_booIstStornoBeleg, value, "IstStornoBeleg")
    End Set
  End Property
  Private _intKennzeichen As Integer = 0
  Public Property Kennzeichen As Integer Implements IPOSBelegInfo.Kennzeichen
    Get
      Return _intKennzeichen
    End Get
    Set(value As Integer)
      SetProperty(_intKennzeichen, value, "Kennzeichen")
    End Set
  End Property
  ''' <summary>
  ''' Cash withdrawals and customer payouts are shown with the sign reversed, so a stored total of
  ''' 50 appears as -50. Every other Kennzeichen shows the total unchanged.
  ''' </summary>
  Public ReadOnly Property AnzeigeBetrag As Decimal Implements IPOSBelegInfo.AnzeigeBetrag
    Get
      If Kennzeichen = POSBelegKennzeichen.Barentnahme Or Kennzeichen = POSBelegKennzeichen.KundengeldAuszahlung Then
        Return GesamtSumme * -1
      Else
        Return GesamtSumme
      End If
    End Get
  End Property
#End Region
#Region " Konstruktor "

  Public Sub New(ByVal BelegID As Int64, ByVal Nummer As String, ByVal GesamtSumme As Decimal, ByVal Kunde As String, ByVal Datum As Date, ByVal Kennzeichen As Integer)

    MyBase.New()
    _lngBelegID = BelegID
    _strNummer = Nummer
    _decGesamtSumme = GesamtSumme
    _strKunde = Kunde
    _datDatum = Datum
    _intKennzeichen = Kennzeichen

  End Sub
  ''' <summary>
  ''' Uses Kennzeichen 0, which AnzeigeBetrag treats like any ordinary receipt.
  ''' </summary>
  Public Sub New(ByVal BelegID As Int64, ByVal Nummer As String, ByVal GesamtSumme As Decimal, ByVal Kunde As String, ByVal Datum As Date)
    Me.New(BelegID, Nummer, GesamtSumme, Kunde, Datum, 0)
  End Sub

#End Region
End Class
#End Region

#Region " LaufkundschaftInfoZeile "

''' <summary>
''' A single editable info text line that notifies when it changes.
''' </summary>
Public Class LaufkundschaftInfoZeile
  Inherits ObjectBase
  Implements ILaufkundschaftInfoZeile

  Private _strText As String = String.Empty
  Public Property Text As String Implements ILaufkundschaftInfoZeile.Text
    Get
      Return _strText
    End Get
    Set(value As String)
      SetProperty(_strText, value, "Text")
    End Set
  End Property

End Class

#End Region

End Namespace

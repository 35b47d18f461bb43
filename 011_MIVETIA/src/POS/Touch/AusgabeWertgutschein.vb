Imports System.ComponentModel.DataAnnotations
Imports System.Windows

Namespace POS.Touch

''' <summary>
''' Issues value vouchers. The total Betrag is the count times the unit value.
''' </summary>
Public Class AusgabeWertgutschein
    Inherits MIVETIA.ObjectBase
    Implements IAusgabeWertgutschein

    Private _objPOSClient As MIVETIA.POS.Client.POSClientBase = Nothing
    Private _intAnzahl As Integer = 1
    Private _decWert As Decimal
    Private _booAnzeigen As Boolean = False
    Private _booBon_Wiederholung As Boolean = False


    ''' <summary>
    ''' Menge
    ''' </summary>
    <CustomValidation(GetType(AusgabeWertgutschein), "AnzahlValidation")> _
    Public Property Anzahl() As Integer Implements IAusgabeWertgutschein.Anzahl
        Get
            Return _intAnzahl
        End Get
        Set(ByVal value As Integer)
            If Me.SetProperty(_intAnzahl, value, "Anzahl") Then
                ' Betrag has no field of its own, so it is announced whenever Anzahl or Wert
                ' changes.
                OnPropertyChanged("Betrag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Preis der Gutscheine
    ''' </summary>
    <CustomValidation(GetType(AusgabeWertgutschein), "WertValidation")> _
    Public Property Wert() As Decimal Implements IAusgabeWertgutschein.Wert
        Get
            Return _decWert
        End Get
        Set(ByVal value As Decimal)
            If Me.SetProperty(_decWert, value, "Wert") Then
                OnPropertyChanged("Betrag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wert der Gutscheine
    ''' </summary>
    Public ReadOnly Property Betrag() As Decimal Implements IAusgabeWertgutschein.Betrag
        Get
            ' Example: 3 vouchers at 20.00 give 60.00. The integer count is widened to Decimal.
            Return Me.Anzahl * Me.Wert
        End Get
    End Property

    ''' <summary>
    ''' Gibt GutscheinVerkauf-Maske frei oder ausgeblendet
    ''' </summary>
    Public ReadOnly Property ButtonVisibility() As Visibility Implements IAusgabeWertgutschein.ButtonVisibility
        Get
            ' Visible only when the voucher setting equals 1, a seller is set and that seller may
            ' issue vouchers. AndAlso stops before Einstellungen is read when no seller is set.
            If _objPOSClient.EinstellungenKassa.KassaWertGutscheine = 1 AndAlso _objPOSClient.Verkaeufer IsNot Nothing AndAlso _objPOSClient.Verkaeufer.Einstellungen.AusgabeWertgutscheinErlaubt = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Eingabemaske anzeigen oder verstecken
    ''' </summary>
    Public Property Anzeigen() As Boolean Implements IAusgabeWertgutschein.Anzeigen
        Get
            Return _booAnzeigen
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_booAnzeigen, value, "Anzeigen") Then
                RaiseEvent AnzeigenChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gibt Auskunk ob eine Bon-Wiederholung in Arbeit ist
    ''' </summary>
    Public Property Bon_Wiederholung() As Boolean Implements IAusgabeWertgutschein.Bon_Wiederholung
        Get
            Return _booBon_Wiederholung
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_booBon_Wiederholung, value, "Bon_Wiederholung")
        End Set
    End Property

#Region "Validierung"

    ''' <summary>
    ''' Anzahl darf nicht 0 sein
    ''' </summary>
    Public Shared Function AnzahlValidation(Value As Integer, Context As ValidationContext) As ValidationResult

        ' Only zero is rejected. Negative counts pass this check.
        If Value = 0 Then
            Return New ValidationResult("Bitte geben Sie die Anzahl der Gutscheine ein!")
        Else
            Return ValidationResult.Success
        End If

    End Function

    ''' <summary>
    ''' Wert darf nicht 0 sein
    ''' </summary>
    Public Shared Function WertValidation(Value As Decimal, Context As ValidationContext) As ValidationResult

        If Value = 0 Then
            Return New ValidationResult("Bitte geben Sie den Einzelwert der Gutscheine ein!")
        Else
            Return ValidationResult.Success
        End If

    End Function
#End Region

    ''' <summary>
    ''' Prüfen, ob Button eingeblendet wird
    ''' </summary>
    Public Sub CheckButtonVisibillity() Implements IAusgabeWertgutschein.CheckButtonVisibillity

        OnPropertyChanged("ButtonVisibility")

    End Sub

    ''' <summary>
    ''' Setzt Werte auf Ausgangswerte zurück (Wird bei Abbrechen der Maske aufgerufen)
    ''' </summary>
    Public Sub ResetWerte() Implements IAusgabeWertgutschein.ResetWerte

        ' Writes the count, value and repeat fields directly and announces them; the display flag
        ' goes through its property. Nothing gives 0 for the value and False for the flag.
        _intAnzahl = 1
        _decWert = Nothing
        Me.Anzeigen = False
        _booBon_Wiederholung = Nothing
        OnPropertyChanged("Anzahl")
        OnPropertyChanged("Wert")
        OnPropertyChanged("Bon_Wiederholung")
        OnPropertyChanged("Betrag")

    End Sub


#Region "Events"

    Public Event AnzeigenChanged As EventHandler(Of EventArgs) Implements IAusgabeWertgutschein.AnzeigenChanged

#End Region


    Public Sub New(POSClient As MIVETIA.POS.Client.POSClientBase)

        _objPOSClient = POSClient

    End Sub

End Class
End Namespace

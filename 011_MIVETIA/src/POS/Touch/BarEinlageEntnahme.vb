' Backs the touch mask for cash deposits and withdrawals, ordinary or private, holding the kind,
' amount and cash-book text as bindable properties. Choosing a kind fills the text with a dated
' default unless the user has typed their own. Opening, cancelling and saving are handed to the
' POS client's OnBarEinlageEntnahme with a matching OptionContext. Both public save entry points
' share one private routine that validates and, for withdrawals, asks the client to check the cash
' level first. While a receipt is being repeated, the amount held when that flag changed is kept,
' so only an increase over it is checked.
Imports System.ComponentModel.DataAnnotations

Namespace POS.Touch
''' <summary>
''' Ermöglicht Bareinlagen und -entnahmen mit Buchung in Kassabuch
''' </summary>
Public Class BarEinlageEntnahme
    Inherits MIVETIA.ObjectBase
    Implements MIVETIA.POS.Touch.IBarEinlageEntnahme

    Private _objPOSClient As MIVETIA.POS.Client.POSClientBase = Nothing
    ''' <summary>
    ''' Last text produced by SetText; it is compared with the current Text to tell an automatic
    ''' text from one the user typed.
    ''' </summary>
    Private _strAutoText As String = String.Empty
    Private _booAnzeigen As Boolean = False
    Private _objArtBetrag As MIVETIA.POS.Touch.ArtBetrag = MIVETIA.POS.Touch.ArtBetrag.None
    Private _booPrivatEinlageEntnahmeVisible As Boolean = False
    ''' <summary>
    ''' Amount captured when Bon_Wiederholung changes; the save subtracts it so that a repeated
    ''' withdrawal only has its increase checked.
    ''' </summary>
    Private _decBetragUrspruenglich As Decimal
    Private _decBetrag As Decimal
    Private _strText As String = String.Empty
    Private _booBon_Wiederholung As Boolean = False


#Region "Eigenschaften"

    ''' <summary>
    ''' Einlageentnahme wird angezeigt
    ''' </summary>
    Public Property Anzeigen() As Boolean Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.Anzeigen
        Get
            Return _booAnzeigen
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_booAnzeigen, value, "Anzeigen") Then
                RaiseEvent AnzeigenChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gibt an ob es sich um einen Einlage/Entnahme oder Privateinlage/entnahme-Button handelt
    ''' </summary>
    <CustomValidation(GetType(BarEinlageEntnahme), "ArtBetragValidation")> _
    Public Property ArtBetrag() As MIVETIA.POS.Touch.ArtBetrag Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.ArtBetrag
        Get
            Return _objArtBetrag
        End Get
        Set(value As MIVETIA.POS.Touch.ArtBetrag)
            ' SetText runs even when SetProperty reports no change, so assigning the same kind
            ' again also restores a cleared text.
            Me.SetProperty(_objArtBetrag, value, "ArtBetrag")
            SetText()
        End Set
    End Property

    ''' <summary>
    ''' Gibt an ob man Privateinlage/entnahme machen darf oder nicht
    ''' </summary>
    Public Property PrivatEinlageEntnahmeVisible() As Boolean Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.PrivatEinlageEntnahmeVisible
        Get
            Return _booPrivatEinlageEntnahmeVisible
        End Get
        Set(value As Boolean)
            Me.SetProperty(_booPrivatEinlageEntnahmeVisible, value, "PrivatEinlageEntnahmeVisible")
        End Set
    End Property

    ''' <summary>
    ''' Der Betrag der ein- bzw. ausgelegt wird
    ''' </summary>
    <CustomValidation(GetType(BarEinlageEntnahme), "BetragValidation")> _
    Public Property Betrag() As Decimal Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.Betrag
        Get
            Return _decBetrag
        End Get
        Set(value As Decimal)
            Me.SetProperty(_decBetrag, value, "Betrag")
        End Set
    End Property

    ''' <summary>
    ''' Der Text welcher im Kassabuch aufscheint
    ''' </summary>
    <CustomValidation(GetType(BarEinlageEntnahme), "TextValidation")> _
    Public Property Text() As String Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.Text
        Get
            Return _strText
        End Get
        Set(value As String)
            Me.SetProperty(_strText, value, "Text")
        End Set
    End Property

    Public Property Bon_Wiederholung As Boolean Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.Bon_Wiederholung
        Get
            Return _booBon_Wiederholung
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_booBon_Wiederholung, value, "Bon_Wiederholung") Then
                ' The snapshot is taken whenever the flag flips, in either direction, and stores
                ' whatever Betrag holds at that moment; an amount entered after the flag is set
                ' does not update it.
                _decBetragUrspruenglich = Betrag
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setzt Text in Abhängigkeit der gewählten Art der Zahlung
    ''' </summary>
    Private Sub SetText()

        Dim strText As String = String.Empty
        ' Date part of the default text in day.month.year form, giving a text such as "Barentnahme
        ' dd.MM.yyyy" built from the client's day date.
        Dim strTagesdatum As String = _objPOSClient.Tagesdatum.ToString("dd.MM.yyyy")

        ' ArtBetrag.None matches no case, so strText stays empty and an automatic text is cleared.
        Select Case Me.ArtBetrag

            Case ArtBetrag.Bareinlage
                strText = String.Format("Bareinlage {0}", strTagesdatum)

            Case ArtBetrag.Barentnahme
                strText = String.Format("Barentnahme {0}", strTagesdatum)

            Case ArtBetrag.Privateinlage
                strText = String.Format("Privateinlage {0}", strTagesdatum)

            Case ArtBetrag.Privatentnahme
                strText = String.Format("Privatentnahme {0}", strTagesdatum)

        End Select

        ' The default is applied only when Text is blank or still equals the previous default.
        ' Example: pick Bareinlage and Text becomes the Bareinlage default; switch to Barentnahme
        ' and it is replaced; type "Wechsel Bank" and any further switch leaves it alone.
        If String.IsNullOrEmpty(Me.Text.Trim) = True Or Me.Text.Trim.Equals(_strAutoText.Trim) Then
            _strAutoText = strText
            ' The field is written directly and Text is announced by hand; _strAutoText is updated
            ' first so the next comparison matches this new default.
            _strText = strText
            OnPropertyChanged("Text")
        End If

    End Sub


#End Region

#Region "Methoden"

    ''' <summary>
    ''' Maske schliessen
    ''' </summary>
    Public Sub BarEinlageEntnahmeAbbrechen() Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.BarEinlageEntnahmeAbbrechen

        _objPOSClient.OnBarEinlageEntnahme(OptionContext.Schliessen)

    End Sub

    ''' <summary>
    ''' Maske anzeigen
    ''' </summary>
    Public Sub BarEinlageEntnahmeAnzeigen() Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.BarEinlageEntnahmeAnzeigen

        ' The client's day-closing check runs before the open request is sent.
        _objPOSClient.CheckTagesabschluss(False)
        _objPOSClient.OnBarEinlageEntnahme(OptionContext.Anzeigen)

    End Sub

    ''' <summary>
    ''' Speichern und Maske schliessen
    ''' </summary>
    Public Async Function BarEinlageEntnahmeSpeichern() As Task(Of Boolean) Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.BarEinlageEntnahmeSpeichern

        ' The two public save methods differ only in the OptionContext they pass to the shared
        ' private routine.
        Return Await BarEinlageEntnahmeSpeichern(OptionContext.Speichern)

    End Function

    ''' <summary>
    ''' Speichern, drucken und Maske schliessen
    ''' </summary>
    Public Async Function BarEinlageEntnahmeSpeichernDrucken() As Task(Of Boolean) Implements MIVETIA.POS.Touch.IBarEinlageEntnahme.BarEinlageEntnahmeSpeichernDrucken

        Return Await BarEinlageEntnahmeSpeichern(OptionContext.SpeichernDrucken)

    End Function

    ''' <summary>
    ''' Speichern
    ''' </summary>
    Private Async Function BarEinlageEntnahmeSpeichern(OptionContext As OptionContext) As Task(Of Boolean)

        Try

            ' Validation runs before any cash check or save.
            Me.ValidateObject()

            ' Only the two withdrawal kinds are checked against the cash level; deposits go
            ' straight to the client.
            If (Me.ArtBetrag = ArtBetrag.Barentnahme) Or (Me.ArtBetrag = ArtBetrag.Privatentnahme) Then
                If Me.Bon_Wiederholung Then
                    ' For a repeated receipt only the increase is checked: with an original amount
                    ' of 50, a new amount of 80 checks 30, while 40 or 50 checks nothing.
                    If Me.Betrag > Me._decBetragUrspruenglich Then
                        ' A True result from the check ends the save with False, and
                        ' OnBarEinlageEntnahme is not called.
                        If Await _objPOSClient.KontrolleKassastandMinus(Me.Betrag - Me._decBetragUrspruenglich) Then
                            Return False
                        End If
                    End If
                Else
                    ' Without a repeated receipt the whole amount goes to the check, with the same
                    ' early return on True.
                    If Await _objPOSClient.KontrolleKassastandMinus(Me.Betrag) Then
                        Return False
                    End If
                End If
            End If

            ' The client's result for Speichern or SpeichernDrucken becomes the result of the
            ' save.
            Return _objPOSClient.OnBarEinlageEntnahme(OptionContext)

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Unterscheidung Einlage/Entnahme vd. ein Pflichtfeld
    ''' </summary>
    Public Shared Function ArtBetragValidation(Value As MIVETIA.POS.Touch.ArtBetrag, Context As ValidationContext) As ValidationResult

        ' None is the field's initial value, so saving without choosing a kind fails here.
        If Value = MIVETIA.POS.Touch.ArtBetrag.None Then
            Return New ValidationResult("Wählen Sie bitte, ob es sich um eine Einlage oder Entnahme handelt.")
        Else
            Return ValidationResult.Success
        End If

    End Function

    ''' <summary>
    ''' Betrag ist Pflichtfeld
    ''' </summary>
    Public Shared Function BetragValidation(Value As Decimal, Context As ValidationContext) As ValidationResult

        ' Only exactly zero is rejected; negative amounts pass this check.
        If Value = 0 Then
            Return New ValidationResult("Geben Sie bitte einen Betrag ein.")
        Else
            Return ValidationResult.Success
        End If

    End Function

    ''' <summary>
    ''' Text min 2 Zeichen
    ''' </summary>
    Public Shared Function TextValidation(Value As String, Context As ValidationContext) As ValidationResult

        ' Length counts every character, so a text of two spaces passes.
        If String.IsNullOrEmpty(Value) = True OrElse Value.Length < 2 Then
            Return New ValidationResult("Geben Sie bitte einen Text ein (min. 2 Stellen).")
        Else
            Return ValidationResult.Success
        End If

    End Function

#Region "Events"

    Public Event AnzeigenChanged As EventHandler(Of EventArgs) Implements IBarEinlageEntnahme.AnzeigenChanged

#End Region


    Public Sub New(POSClient As MIVETIA.POS.Client.POSClientBase)
        ' SetText, the open, close and save calls and the cash check all go through this client,
        ' so each of them dereferences it.
        _objPOSClient = POSClient
    End Sub

End Class
End Namespace

' Backs the touch mask for entering change money, and the visibility of the button that opens it.
' Opening, cancelling and saving are forwarded to the POS client's OnWechselGeld with a matching
' OptionContext, except that cancelling during start-up closes the client itself. Whenever the
' mask's display flag changes, the client's fixed-change setting is remembered, and a cancel
' writes it back. The button's visibility is computed from the current seller's settings and
' AbfrageMoeglich. It is re-announced when AbfrageMoeglich changes, when the client's Verkaeufer
' changes, or when CheckButtonVisibillity is called.
Imports System.Windows

Namespace POS.Touch
''' <summary>
''' Ermöglicht Einlage von Wechselgeld
''' </summary>
Public Class WechselGeld
    Inherits MIVETIA.ObjectBase
    Implements IWechselgeld


    Private _objPOSClient As MIVETIA.POS.Client.POSClientBase = Nothing
    ''' <summary>
    ''' Copy of the client's FixesWechselgeld taken when Anzeigen changes; WechselgeldAbbrechen
    ''' restores it.
    ''' </summary>
    Private _booFixesWechselgeldEinstieg As Boolean = False
    Private _booAnzeigen As Boolean = False
    Private _decBetrag As Decimal
    Private _strHinweisText As String = String.Empty
    Private _booHinweisTextAnzeigen As Boolean = False
    Private _booInitialisierung As Boolean = False
    ''' <summary>
    ''' Starts True, so the button depends only on the seller setting until this flag is turned off.
    ''' </summary>
    Private _booAbfrageMoeglich As Boolean = True
    Private _booKassabuchAktiv As Boolean = False

#Region "Eigenschaften"
    ''' <summary>
    ''' Ein- oder ausblenden
    ''' </summary>
    Public Property Anzeigen() As Boolean Implements IWechselgeld.Anzeigen
        Get
            Return _booAnzeigen
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_booAnzeigen, value, "Anzeigen") Then
                ' The snapshot is taken on every change of Anzeigen, hiding as well as showing, so
                ' it holds the setting as of the last show or hide.
                _booFixesWechselgeldEinstieg = _objPOSClient.EinstellungenKassa.FixesWechselgeld
                RaiseEvent AnzeigenChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wechselgeld
    ''' </summary>
    Public Property Betrag() As Decimal Implements IWechselgeld.Betrag
        Get
            Return _decBetrag
        End Get
        Set(value As Decimal)
            Me.SetProperty(_decBetrag, value, "Betrag")
        End Set
    End Property

    ''' <summary>
    ''' Hinweis-Text für UI
    ''' </summary>
    Public Property HinweisText() As String Implements IWechselgeld.HinweisText
        Get
            Return _strHinweisText
        End Get
        Set(value As String)
            Me.SetProperty(_strHinweisText, value, "HinweisText")
        End Set
    End Property

    Public Property HinweisTextAnzeigen() As Boolean Implements IWechselgeld.HinweisTextAnzeigen
        Get
            Return _booHinweisTextAnzeigen
        End Get
        Set(value As Boolean)
            Me.SetProperty(_booHinweisTextAnzeigen, value, "HinweisTextAnzeigen")
        End Set
    End Property

    ''' <summary>
    ''' Wird bei Programmstart angezeigt und erwartet Veingabe
    ''' </summary>
    Public Property Initialisierung() As Boolean Implements IWechselgeld.Initialisierung
        Get
            Return _booInitialisierung
        End Get
        Set(value As Boolean)
            Me.SetProperty(_booInitialisierung, value, "Initialisierung")
        End Set
    End Property

    ''' <summary>
    ''' Gibt Freigabe zur Wechselgeld-Abfrage
    ''' </summary>
    Public Property AbfrageMoeglich() As Boolean Implements IWechselgeld.AbfrageMoeglich
        Get
            Return _booAbfrageMoeglich
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_booAbfrageMoeglich, value, "AbfrageMoeglich") Then
                OnPropertyChanged("ButtonVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sichtbarkeit des Wechselgeld-Buttons
    ''' </summary>
    Public ReadOnly Property ButtonVisibility() As Visibility Implements IWechselgeld.ButtonVisibility
        Get
            ' Evaluated on each read, so bindings only pick up a new seller or permission when
            ' ButtonVisibility is announced.
            If _objPOSClient.Verkaeufer.Einstellungen.WechselgeldEingabeErlaubt = True AndAlso Me.AbfrageMoeglich Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Kasse hat Kassabuch aktiviert
    ''' </summary>
    Public Property KassabuchAktiv() As Boolean Implements IWechselgeld.KassabuchAktiv
        Get
            Return _booKassabuchAktiv
        End Get
        Set(value As Boolean)
            Me.SetProperty(_booKassabuchAktiv, value, "KassabuchAktiv")
        End Set
    End Property

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Maske anzeigen
    ''' </summary>
    Public Sub WechselgeldAnzeigen() Implements IWechselgeld.WechselgeldAnzeigen

        _objPOSClient.OnWechselGeld(OptionContext.Anzeigen)

    End Sub

    ''' <summary>
    ''' Maske schliessen ohne Speichern
    ''' </summary>
    Public Sub WechselgeldAbbrechen() Implements IWechselgeld.WechselgeldAbbrechen

        ' Undoes any change to the fixed-change setting made since the display flag last changed.
        _objPOSClient.EinstellungenKassa.FixesWechselgeld = _booFixesWechselgeldEinstieg

        ' During start-up a cancel ends the client with its own exit mode instead of only closing
        ' the mask.
        If Me.Initialisierung = True Then
            _objPOSClient.Schliessen(ExitMode.AbbrechenWechselgeldBeiInitialize)
        Else
            _objPOSClient.OnWechselGeld(OptionContext.Schliessen)
        End If

    End Sub

    ''' <summary>
    ''' Speichern und Maske schliessen
    ''' </summary>
    Public Sub WechselgeldSpeichern() Implements IWechselgeld.WechselgeldSpeichern

        _objPOSClient.OnWechselGeld(OptionContext.Speichern)

    End Sub

    ''' <summary>
    ''' Buttonsichtbarkeit prüfen
    ''' </summary>
    Public Sub CheckButtonVisibillity() Implements IWechselgeld.CheckButtonVisibillity

        OnPropertyChanged("ButtonVisibility")

    End Sub

#End Region

#Region "Events"

    Public Event AnzeigenChanged As EventHandler(Of EventArgs) Implements IWechselgeld.AnzeigenChanged


    Private Sub _objPOSClient_PropertyChanged(Sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a change of seller matters here, because the button's permission comes from the
        ' seller's settings.
        If e.PropertyName.Equals("Verkaeufer") Then
            OnPropertyChanged("ButtonVisibility")
        End If
    End Sub

#End Region


    Public Sub New(POSClient As MIVETIA.POS.Client.POSClientBase)
        _objPOSClient = POSClient
        ' Subscribing in the constructor keeps the button in step with seller changes from the
        ' moment this object exists.
        AddHandler _objPOSClient.PropertyChanged, AddressOf _objPOSClient_PropertyChanged
    End Sub


End Class
End Namespace

' Backs a tablet numeric-entry dialog for quantity, price, position discount or receipt (Beleg)
' discount, chosen by the client's AktuelleEingabeFunktion_Readonly when the view model is built.
' Initialize opens an edit on the current position or the Beleg, depending on
' FunktionsButtonEbene. It also saves the old value, sets the title and upper limit, and creates
' the numeric keypad. Fertig validates and commits at the chosen level; at Gesamtebene it also
' checks the receipt discount and moves input on to Zahlungsmittel. Abbrechen rolls back through
' CancelEdit or by writing the saved values back. The visibility properties show only the input
' area for the current function.
Imports System.Windows
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETEingabeWertViewModel
    Inherits POSViewModelBase

    ''' <summary>
    ''' True when the caller already holds an edit on AktuellePosition. The dialog then neither
    ''' begins nor ends one, and on cancel it restores the changed field by hand.
    ''' </summary>
    Private _booPositionsEdit As Boolean = False
    ''' <summary>
    ''' Value saved in Initialize for restoring on cancel. In the Gesamtrabatt cases it holds the
    ''' Zwischensumme, which no path here writes back.
    ''' </summary>
    Private _decTempWert As Decimal? = Nothing
    Private _objTempRabattart As RabattArt = RabattArt.None
    Private _objFunktionsButtonEbene As FunktionsButtonEbene = FunktionsButtonEbene.None
    ''' <summary>
    ''' Set only by the four-argument constructor. When true, Fertig may complete a new placeholder
    ''' position at either level.
    ''' </summary>
    Private _booPositionsabschluss As Boolean = False
    Private _NumericKeyPadViewModel As NumericKeyPadViewModel = Nothing
    Private _FertigCommand As Command = New Command(AddressOf Fertig)
    Private _AbbrechenCommand As Command = New Command(AddressOf Abbrechen)
    ''' <summary>
    ''' Backspace button that routes FunktionsType.ZeichenLoeschen through the inherited
    ''' FunktionAusfuehren.
    ''' </summary>
    Private _ZeichenLoeschenCommand As FunktionsCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing, "Backspace.png"), AddressOf FunktionAusfuehren(Of IFunktionsButton))

    Public Sub New(ByVal CurrentClient As Client.POSClientBase, ByVal PositionsEdit As Boolean, FunktionsButtonEbene As FunktionsButtonEbene, ByVal Positionsabschluss As Boolean)
        MyBase.New(CurrentClient)
        _booPositionsabschluss = Positionsabschluss
        Initialize(CurrentClient, PositionsEdit, FunktionsButtonEbene)
    End Sub

    Public Sub New(ByVal CurrentClient As Client.POSClientBase, ByVal PositionsEdit As Boolean, FunktionsButtonEbene As FunktionsButtonEbene)
        MyBase.New(CurrentClient)
        Initialize(CurrentClient, PositionsEdit, FunktionsButtonEbene)
    End Sub

    Private Sub Initialize(ByVal CurrentClient As Client.POSClientBase, ByVal PositionsEdit As Boolean, FunktionsButtonEbene As FunktionsButtonEbene)
        _booPositionsEdit = PositionsEdit
        _objFunktionsButtonEbene = FunktionsButtonEbene
        ' The position edit begins here only at PositionsEbene and only when no outer edit exists.
        If _objFunktionsButtonEbene = FunktionsButtonEbene.PositionsEbene And PositionsEdit = False Then
            Me.Client.AktuellePosition.BeginEdit()
        End If
        ' Receipt-level entry always opens an edit on the Beleg; Fertig ends it and Abbrechen
        ' cancels it.
        If _objFunktionsButtonEbene = FunktionsButtonEbene.Gesamtebene Then
            Me.Client.Beleg.BeginEdit()
        End If
        ' Any other function leaves the title as it is, _decTempWert at Nothing and _decMaxValue
        ' at 0.
        Select Case Me.Client.AktuelleEingabeFunktion_Readonly
            Case FunktionsType.MengeEingeben
                Titel = "Menge"
                _decTempWert = Me.Client.AktuellePosition.Menge
                ' Quantities are capped at 99999, while price and both discount kinds use the
                ' 999999 amount cap.
                _decMaxValue = _decMaxValueMenge
            Case FunktionsType.PreisEingeben
                Titel = "Preis"
                _decTempWert = Me.Client.AktuellePosition.Preis
                _decMaxValue = _decMaxValueBetrag
            Case FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent
                Titel = "Positionsrabatt"
                _decTempWert = Me.Client.AktuellePosition.RabattSatz
                _objTempRabattart = Me.Client.AktuellePosition.RabattArt
                _decMaxValue = _decMaxValueBetrag
            Case FunktionsType.GesamtRabattBetrag, FunktionsType.GesamtRabattProzent
                Titel = "Gesamtrabatt"
                _decTempWert = Me.Client.Beleg.Zwischensumme
                _objTempRabattart = Me.Client.Beleg.RabattArt
                _decMaxValue = _decMaxValueBetrag
        End Select
        ' The notifications are raised after the switch, so bindings read the final keypad and
        ' limit.
        Me.NumericKeyPadViewModel = New NumericKeyPadViewModel(Me.Client, True, True)
        OnPropertyChanged("NumericKeyPadViewModel")
        OnPropertyChanged("MaxValue")
    End Sub

    Public Property NumericKeyPadViewModel() As NumericKeyPadViewModel
        Get
            Return _NumericKeyPadViewModel
        End Get
        Set(ByVal value As NumericKeyPadViewModel)
            _NumericKeyPadViewModel = value
        End Set
    End Property

    Public Property FertigCommand() As Command
        Get
            Return _FertigCommand
        End Get
        Set(ByVal value As Command)
            _FertigCommand = value
        End Set
    End Property

    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property

    Public Property ZeichenLoeschenCommand As FunktionsCommand
        Get
            Return _ZeichenLoeschenCommand
        End Get
        Set(value As FunktionsCommand)
            _ZeichenLoeschenCommand = value
        End Set
    End Property

    Public ReadOnly Property MengeVisibility() As Visibility
        Get
            ' The visibility properties only read the current function, so they match the value
            ' chosen in Initialize as long as that function is unchanged.
            Return If(Me.Client.AktuelleEingabeFunktion_Readonly = FunktionsType.MengeEingeben, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property PreisVisibility() As Visibility
        Get
            Return If(Me.Client.AktuelleEingabeFunktion_Readonly = FunktionsType.PreisEingeben, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property PositionsRabattVisibility() As Visibility
        Get
            Select Case Me.Client.AktuelleEingabeFunktion_Readonly
                Case FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent
                    Return Windows.Visibility.Visible
                Case Else
                    Return Windows.Visibility.Collapsed
            End Select
        End Get
    End Property

    Public ReadOnly Property GesamtRabattVisibility() As Visibility
        Get
            Select Case Me.Client.AktuelleEingabeFunktion_Readonly
                Case FunktionsType.GesamtRabattBetrag, FunktionsType.GesamtRabattProzent
                    Return Windows.Visibility.Visible
                Case Else
                    Return Windows.Visibility.Collapsed
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Each read builds a fresh two-entry list (Prozent, Betrag), so None is never offered as a
    ''' choice.
    ''' </summary>
    Public ReadOnly Property ListeRabatte() As Collections.ObjectModel.ObservableCollection(Of RabattArt)
        Get
            Dim lstRabatte As New Collections.ObjectModel.ObservableCollection(Of RabattArt)
            lstRabatte.Add(RabattArt.Prozent)
            lstRabatte.Add(RabattArt.Betrag)
            Return lstRabatte
        End Get
    End Property

    Const _decMaxValueMenge As Decimal = 99999
    Const _decMaxValueBetrag As Decimal = 999999
    Public ReadOnly Property MaxValue() As Decimal
        Get
            Return _decMaxValue
        End Get
    End Property
    ''' <summary>
    ''' Stays 0 until Initialize sets it for one of the recognised functions.
    ''' </summary>
    Private _decMaxValue As Decimal = 0


    Private Sub Fertig()
        Try
            ' At position level, this dialog commits only when it opened the edit itself. With
            ' PositionsEdit, the outer screen commits later in its own Fertig.
            If _objFunktionsButtonEbene = FunktionsButtonEbene.PositionsEbene Then
                If _booPositionsEdit = False Then
                    Me.Client.AktuellePosition.ValidateObject()
                    If Me.Client.AktuellePosition.EditInProgress Then
                        Me.Client.AktuellePosition.EndEdit()
                    End If
                    Me.Client.OnPositionChanged(Me.Client.AktuellePosition)
                End If
            ElseIf _objFunktionsButtonEbene = FunktionsButtonEbene.Gesamtebene Then
                Select Case Me.Client.Beleg.RabattArt
                    Case RabattArt.Prozent
                        ' A percent discount above 100 is rejected. For example, a RabattSatz of
                        ' 120 throws, and the catch shows the message with the Beleg edit still
                        ' open.
                        If Me.Client.Beleg.RabattSatz > 100 Then
                            Throw New MIVETIAException("Maximal 100% Rabatt möglich.")
                        End If
                    Case RabattArt.Betrag
                        ' Magnitudes are compared, so signs do not matter. With a Zwischensumme of
                        ' -50.00, a RabattSatz of 60 fails and 50 passes. The message prints the
                        ' limit with two decimals.
                        If Math.Abs(Me.Client.Beleg.RabattSatz) > Math.Abs(Me.Client.Beleg.Zwischensumme) Then
                            Throw New MIVETIAException(String.Format("Maximaler Betragsrabatt von {0} zulässig.", Me.Client.Beleg.Zwischensumme.ToString("N2")))
                        End If
                End Select
                If Me.Client.Beleg.EditInProgress Then
                    Me.Client.Beleg.EndEdit()
                End If
                ' After the commit, the client is notified of the receipt change, and the tablet
                ' view switches input to payment means.
                Me.Client.OnBelegAbschlussChanged()
                Me.Client.TABLETViewSteuerung.SetAktuelleEingabefunktion(FunktionsType.Zahlungsmittel)
            End If
            ' This check runs at either level. Only a new placeholder that the client reports as
            ' complete is finished.
            If _booPositionsabschluss Then
                If Me.Client.AktuellePosition.PlatzhalterNeu AndAlso Me.Client.PositionIstVollstaendig() Then
                    Me.Client.PositionAbschliessen()
                End If
            End If
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub Abbrechen()
        Try
            If _objFunktionsButtonEbene = FunktionsButtonEbene.PositionsEbene Then
                If _booPositionsEdit = False Then
                    ' EditInProgress guards against cancelling an edit that has already ended or
                    ' was never started.
                    If Me.Client.AktuellePosition.EditInProgress Then
                        Me.Client.AktuellePosition.CancelEdit()
                    End If
                Else
                    ' Without an edit of its own, the dialog writes back only the field this
                    ' function edits. For any other function, nothing is restored.
                    Select Case Me.Client.AktuelleEingabeFunktion_Readonly
                        Case FunktionsType.MengeEingeben
                            Me.Client.AktuellePosition.Menge = _decTempWert
                        Case FunktionsType.PreisEingeben
                            Me.Client.AktuellePosition.Preis = _decTempWert
                        Case FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent
                            Me.Client.AktuellePosition.RabattSatz = _decTempWert
                            Me.Client.AktuellePosition.RabattArt = _objTempRabattart
                    End Select
                End If
            ElseIf _objFunktionsButtonEbene = FunktionsButtonEbene.Gesamtebene Then
                ' The Beleg is restored only through CancelEdit; the saved Zwischensumme plays no
                ' part here.
                If Me.Client.Beleg.EditInProgress Then
                    Me.Client.Beleg.CancelEdit()
                End If
            End If
            Me.Close(True)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub


End Class
End Namespace

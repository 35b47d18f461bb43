' Drives the tablet order-entry screen. It holds one swappable content area, ActiveVM, which
' switches between the navigation group list, the product area and an options view. The client's
' navigation-button event decides between navigation and products. Opening options stores the
' previous content in _objTempVM so OptionenBeendenCommand can restore it. Function buttons run
' through the overridden FunktionAusfuehren, which adds checks or modal dialogs for some types and
' passes the rest to the base class. Button visibility and enabled states are re-announced
' whenever ActiveVM changes or the client reports a new AktuellePosition.
Namespace POS.Touch
Public Class TABLETErfassenViewModel
    Inherits POSViewModelBase

    ''' <summary>
    ''' Content view model that was shown before the options view opened. It is written only when
    ''' options are opened and read when they are closed. It is never reset to Nothing, and each new
    ''' opening overwrites it.
    ''' </summary>
    Private _objTempVM As ViewModelBase

#Region "Menüleiste Unten"


    Private _TABLETMenueLeisteUnten As TABLETMenueleisteUntenViewModel
    Public Property TABLETMenueLeisteUnten() As TABLETMenueleisteUntenViewModel
        Get
            Return _TABLETMenueLeisteUnten
        End Get
        Set(value As TABLETMenueleisteUntenViewModel)
            _TABLETMenueLeisteUnten = value
        End Set

    End Property

    Private _TABLETPositionLoeschenCommand As FunktionsCommand
    Public Property TABLETPositionLoeschenCommand As FunktionsCommand
        Get
            Return _TABLETPositionLoeschenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionLoeschenCommand = value
        End Set
    End Property

    Private _TABLETPositionEditierenCommand As FunktionsCommand
    Public Property TABLETPositionEditierenCommand As FunktionsCommand
        Get
            Return _TABLETPositionEditierenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionEditierenCommand = value
        End Set
    End Property

    Private _TABLETPositionRabattBetragCommand As FunktionsCommand
    Public Property TABLETPositionRabattBetragCommand As FunktionsCommand
        Get
            Return _TABLETPositionRabattBetragCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionRabattBetragCommand = value
        End Set
    End Property

    Private _TABLETPositionTextEingebenCommand As FunktionsCommand
    Public Property TABLETPositionTextEingebenCommand As FunktionsCommand
        Get
            Return _TABLETPositionTextEingebenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionTextEingebenCommand = value
        End Set
    End Property

    Private _TABLETPositionAnzahlErhoehenCommand As FunktionsCommand
    Public Property TABLETPositionAnzahlErhoehenCommand As FunktionsCommand
        Get
            Return _TABLETPositionAnzahlErhoehenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionAnzahlErhoehenCommand = value
        End Set
    End Property

    Private _TABLETPositionAnzahlVerringernCommand As FunktionsCommand
    Public Property TABLETPositionAnzahlVerringernCommand As FunktionsCommand
        Get
            Return _TABLETPositionAnzahlVerringernCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETPositionAnzahlVerringernCommand = value
        End Set
    End Property

    Private _TABLETOptionenErfassenCommand As FunktionsCommand
    Public Property TABLETOptionenErfassenCommand As FunktionsCommand
        Get
            Return _TABLETOptionenErfassenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETOptionenErfassenCommand = value
        End Set
    End Property

    Private _TABLETNavigation As TABLETNavigationsViewModel
    Public Property TABLETNavigation As TABLETNavigationsViewModel
        Get
            Return _TABLETNavigation
        End Get
        Set(ByVal value As TABLETNavigationsViewModel)
            _TABLETNavigation = value
        End Set
    End Property

    Private _TABLETProdukteBereich As TABLETProdukteBereichViewModel
    Public Property TABLETProdukteBereich As TABLETProdukteBereichViewModel
        Get
            Return _TABLETProdukteBereich
        End Get
        Set(ByVal value As TABLETProdukteBereichViewModel)
            _TABLETProdukteBereich = value
        End Set
    End Property

    ''' <summary>
    ''' Built at field initialization. The FunktionsCommand properties, by contrast, are built by
    ''' the constructor through CreateFunktionsCommand.
    ''' </summary>
    Private _OptionenBeendenCommand As Command = New Command(AddressOf OptionenBeendenDelegate)
    Public Property OptionenBeendenCommand As Command
        Get
            Return _OptionenBeendenCommand
        End Get
        Set(ByVal value As Command)
            _OptionenBeendenCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Closing options first resets the client's minus-sign option. It then returns to the saved
    ''' content, or to the navigation view when nothing was saved.
    ''' </summary>
    Private Sub OptionenBeendenDelegate()
        Me.Client.Optionen.VorzeichenMinus = False

        If Me._objTempVM IsNot Nothing Then
            Me.ActiveVM = Me._objTempVM
        Else
            Me.ActiveVM = Me.TABLETNavigation
        End If

    End Sub

    Private _TABLETBonAbbruchCommand As FunktionsCommand
    Public Property TABLETBonAbbruchCommand As FunktionsCommand
        Get
            Return _TABLETBonAbbruchCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETBonAbbruchCommand = value
        End Set
    End Property

    Private _TABLETBonAbschlussCommand As FunktionsCommand
    Public Property TABLETBonAbschlussCommand As FunktionsCommand
        Get
            Return _TABLETBonAbschlussCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TABLETBonAbschlussCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Caption for the finish button, and it mirrors the BonAbschluss branch of FunktionAusfuehren.
    ''' For example, a new cash sale with SchnellAbschluss on gives "Abschluss", and with it off
    ''' gives "Weiter". A table that is not a new cash sale gives "Parken", since finishing it parks
    ''' the table instead.
    ''' </summary>
    Public ReadOnly Property FertigCommandText() As String
        Get
            Dim strText As String
            If Me.Client.ParkFunktion.AktuellerTischBereich.NeuerBarverkauf = True Then
                If Me.Client.EinstellungenKassa.SchnellAbschluss = True Then
                    strText = "Abschluss"
                Else
                    strText = "Weiter"
                End If
            Else
                strText = "Parken"
            End If
            Return strText
        End Get
    End Property

    Private _objActiveVM As ViewModelBase = Nothing
    ''' <summary>
    ''' After SetProperty stores the value, the three dependent properties are announced so bindings
    ''' re-read visibility and enabled state whenever the content area switches.
    ''' </summary>
    Public Property ActiveVM() As ViewModelBase
        Get
            Return _objActiveVM
        End Get
        Set(ByVal value As ViewModelBase)
            SetProperty(_objActiveVM, value, "ActiveVM")
            OnPropertyChanged("EingabeOptionenBeendenVisibility")
            OnPropertyChanged("WeitereOptionenEnabled")
            OnPropertyChanged("EditButtonEnabled")
        End Set
    End Property

    Public ReadOnly Property EingabeOptionenBeendenVisibility() As System.Windows.Visibility
        Get
            If GetOptionenAktiv() = True Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when the active content is an OptionenViewModel or a subclass of it. ActiveVM must not
    ''' be Nothing here because GetType is called on it; the constructor assigns it early for this
    ''' reason.
    ''' </summary>
    Private Function GetOptionenAktiv() As Boolean
        Dim booAktiv As Boolean = False
        If GetType(OptionenViewModel).IsAssignableFrom(ActiveVM.GetType) Then
            booAktiv = True
        End If
        Return booAktiv
    End Function

    Private _booWeitereOptionenEnabled As Boolean = True
    ''' <summary>
    ''' Inverse of GetOptionenAktiv: further options stay disabled while the options view is
    ''' showing.
    ''' </summary>
    Public ReadOnly Property WeitereOptionenEnabled() As Boolean
        Get
            If GetOptionenAktiv() = True Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both conditions must hold: options must not be shown, and the current position's NurText
    ''' flag, passed through TurnBooleanConverter, must convert to True. Otherwise the result is
    ''' False.
    ''' </summary>
    Public ReadOnly Property EditButtonEnabled() As Boolean
        Get
            If WeitereOptionenEnabled = False Then Return False

            Dim BoolConverter As New TurnBooleanConverter
            If CBool(BoolConverter.Convert(Me.Client.AktuellePosition.NurText, Nothing, Nothing, Nothing)) = False Then Return False
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Private, so instances come only from Anzeigen. It subscribes to the client's
    ''' navigation-button and property-change events, creates the child view models, starts on the
    ''' navigation view, and then builds the function commands.
    ''' </summary>
    Private Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient)

        AddHandler CurrentClient.AktuellerNavigationsButtonChanged, AddressOf CurrentClientOnAktuellerNavigationsButtonChanged
        AddHandler Me.Client.PropertyChanged, AddressOf CurrentClientOnPropertyChanged

        Me.TABLETMenueLeisteUnten = New TABLETMenueleisteUntenViewModel(Me.Client, FunktionsButtonEbene.PositionsEbene)

        Me.TABLETNavigation = New TABLETNavigationsViewModel(Me.Client)

        Me.TABLETProdukteBereich = New TABLETProdukteBereichViewModel(Me.Client)
        ' Placed after TABLETNavigation is created, so the setter's notifications never see a null
        ' content area when GetOptionenAktiv is evaluated.
        Me.ActiveVM = Me.TABLETNavigation

        Me.TABLETPositionLoeschenCommand = CreateFunktionsCommand(FunktionsType.PositionLoeschen, True)
        Me.TABLETPositionEditierenCommand = CreateFunktionsCommand(FunktionsType.TABLETPositionEdit, True)
        Me.TABLETPositionRabattBetragCommand = CreateFunktionsCommand(FunktionsType.PositionsRabattBetrag, True)
        Me.TABLETPositionTextEingebenCommand = CreateFunktionsCommand(FunktionsType.TextEingeben, True)
        Me.TABLETPositionAnzahlErhoehenCommand = CreateFunktionsCommand(FunktionsType.PositionsAnzahlErhoehen, True)
        Me.TABLETPositionAnzahlVerringernCommand = CreateFunktionsCommand(FunktionsType.PositionsAnzahlVerringern, True)
        Me.TABLETOptionenErfassenCommand = CreateFunktionsCommand(FunktionsType.TABLETOptionenEinblenden, True)

        Me.TABLETBonAbbruchCommand = CreateFunktionsCommand(FunktionsType.BonAbbruch, True)
        Me.TABLETBonAbschlussCommand = CreateFunktionsCommand(FunktionsType.BonAbschluss, True)

    End Sub

    ''' <summary>
    ''' An existing instance is reused when the main view model can select one of this type.
    ''' Otherwise a new instance is created with the main view model's client and made the active
    ''' view model.
    ''' </summary>
    Public Shared Sub Anzeigen()
        If TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETErfassenViewModel)) = False Then
            TABLETMainViewModel.Current.ActiveViewModel = New TABLETErfassenViewModel(TABLETMainViewModel.Current.Client)
        End If
    End Sub

    ''' <summary>
    ''' With no current navigation button, the group list is shown; any selected button shows the
    ''' product area. This also replaces the options view if it was open.
    ''' </summary>
    Private Sub CurrentClientOnAktuellerNavigationsButtonChanged(sender As Object, e As EventArgs)
        If Me.Client.AktuellerNavigationsButton Is Nothing Then
            Me.ActiveVM = Me.TABLETNavigation
        Else
            Me.ActiveVM = Me.TABLETProdukteBereich
        End If
    End Sub

    ''' <summary>
    ''' Only AktuellePosition changes are forwarded, because EditButtonEnabled depends on that
    ''' position's NurText flag.
    ''' </summary>
    Private Sub CurrentClientOnPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName.Equals("AktuellePosition") Then
            Me.OnPropertyChanged("EditButtonEnabled")
        End If
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so callers do not wait for dialogs. The outer Try still catches
    ''' failures after an Await, because they resume inside it. Each case decides whether the base
    ''' implementation runs at all.
    ''' </summary>
    Protected Overrides Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)
        Try
            Select Case Funktion.Type
                Case FunktionsType.TextEingeben
                    ' A new placeholder position is marked text-only before the base function
                    ' runs, so the entered text lands on a text position.
                    If Me.Client.AktuellePosition.PlatzhalterNeu = True Then
                        Me.Client.AktuellePosition.NurText = True
                    End If
                    MyBase.FunktionAusfuehren(Funktion)

                    Try
                        ' The text dialog opens after the base call. Its own Catch reports errors
                        ' without reaching the outer handler.
                        Dim VM As New TABLETEingabeTextViewModel(Me.Client, False)
                        Await DialogWindow.ShowDialogWindow(VM, New TABLETEingabeTextView, False, "TABLETWindowStyle")
                    Catch ex As Exception
                        MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                    End Try

                Case FunktionsType.PositionsRabattBetrag,
                    FunktionsType.PositionsRabattProzent
                    ' Discounts are ignored on text-only positions, and the base function is not
                    ' called.
                    If Me.Client.AktuellePosition.NurText = True Then
                        Exit Sub
                    End If
                    ' When the placeholder is current and other positions exist, the discount goes
                    ' to the real position with the highest PosIndex. For example, positions with
                    ' PosIndex 1 and 2 plus the placeholder select position 2.
                    If Me.Client.AktuellePosition.PlatzhalterNeu = True And Me.Client.Beleg.Positionen.Count > 1 Then
                        Me.Client.AktuellePosition = Me.Client.Beleg.Positionen.Where(Function(p) p.PlatzhalterNeu = False).OrderBy(Function(p) p.PosIndex).Last
                    End If
                    MyBase.FunktionAusfuehren(Funktion)

                    Try

                        Dim VM As New TABLETEingabeWertViewModel(Me.Client, False, FunktionsButtonEbene.PositionsEbene)
                        Await DialogWindow.ShowDialogWindow(VM, New TABLETEingabeWertView, False, "TABLETWindowStyle")

                        ' After the value dialog closes, the selection moves back to the last
                        ' position in the list.
                        Me.Client.AktuellePosition = Me.Client.Beleg.Positionen.Last

                    Catch ex As Exception
                        MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                    End Try

                Case FunktionsType.BonAbbruch
                    ' With positions present, the base cancel runs only after a Yes answer. With
                    ' none, there is nothing to discard, so the screen returns straight to the
                    ' start view without asking.
                    If Me.Client.Beleg.AnzahlPositionen > 0 Then
                        Dim objResult As Boolean
                        objResult = MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie wirklich die Positionen verwerfen und einen neuen Barverkauf beginnen?")
                        If objResult = True Then
                            MyBase.FunktionAusfuehren(Funktion)
                        End If
                    Else
                        TABLETMainViewModel.Current.ZurueckZuEinstieg()
                    End If

                Case FunktionsType.BonAbschluss
                    ' A new cash sale finishes through the base class. Any other table is parked:
                    ' PositionenAufnehmen is cleared before ParkenFertigstellen(False) runs.
                    If Me.Client.ParkFunktion.AktuellerTischBereich.NeuerBarverkauf = True Then
                        MyBase.FunktionAusfuehren(Funktion)
                    Else
                        Me.Client.ParkFunktion.PositionenAufnehmen = False
                        Me.Client.ParkFunktion.ParkenFertigstellen(False)
                    End If
                Case FunktionsType.TABLETOptionenEinblenden
                    ' When options are already shown, the call is ignored so _objTempVM keeps the
                    ' view to return to and is not overwritten with the options view itself.
                    If GetType(OptionenViewModel).IsAssignableFrom(ActiveVM.GetType) Then
                        Exit Sub
                    End If
                    ' Saved before switching, so closing options can restore this content.
                    Me._objTempVM = Me.ActiveVM
                    Me.TABLETMenueLeisteUnten.CloseToogleButton()
                    Dim VM As New OptionenViewModel(Me.Client)
                    Me.ActiveVM = VM

                Case FunktionsType.TABLETPositionEdit

                    Try
                        Dim EditPosition As New TABLETPositionEditViewModel(Me.Client)
                        Await DialogWindow.ShowDialogWindow(EditPosition, New TABLETPositionEditView, False, "TABLETWindowStyle")
                    Catch ex As Exception
                        MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                    End Try

                ' Every other type, including delete and quantity changes, goes straight to the
                ' base implementation.
                Case Else
                    MyBase.FunktionAusfuehren(Funktion)

            End Select

        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

End Class
End Namespace

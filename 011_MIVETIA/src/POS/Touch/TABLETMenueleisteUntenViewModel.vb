' Backs a tablet bottom menu bar that is built for one button level, position or total, fixed at
' construction. Initialize fills the user function commands once from the matching
' TABLETViewSteuerung list. CheckButtonState rebuilds the second row of receipt-type closing
' buttons (training, own consumption, advertising costs) at startup, whenever Abschluss turns
' true, and whenever payment methods are initialized. Every button click raises CommandKlicked
' first and is then dispatched by type, with the total level switching input back to payment
' afterwards.
Imports MIVETIA.Caching.Client

Namespace POS.Touch

Public Class TABLETMenueleisteUntenViewModel
    Inherits POSViewModelBase

    ''' <summary>
    ''' The level is set once in Initialize. It decides which button list is loaded and whether the
    ''' second row can show.
    ''' </summary>
    Private _objFunktionsButtonEbene As FunktionsButtonEbene = FunktionsButtonEbene.None

#Region "Events"
    ''' <summary>
    ''' This is raised at the start of every function execution and by CloseToogleButton.
    ''' </summary>
    Public Event CommandKlicked As EventHandler(Of EventArgs)
#End Region

#Region "private Variables"
    Private _objBenutzerFunktionsCommands As New ObjectModel.ObservableCollection(Of FunktionsCommand)
    ''' <summary>
    ''' The read-only wrapper shows later Add and Clear calls on the private collection, so bindings
    ''' see updates without being able to modify it.
    ''' </summary>
    Private _objBenutzerFunktionsCommandsReadonly As New ObjectModel.ReadOnlyObservableCollection(Of FunktionsCommand)(_objBenutzerFunktionsCommands)

    Private _objBelegartAbschlussCommands As New ObjectModel.ObservableCollection(Of FunktionsCommand)
    ''' <summary>
    ''' This is rebuilt by CheckButtonState, and its count drives CommandZeile2Visibility.
    ''' </summary>
    Private _objBelegartAbschlussCommandsReadonly As New ObjectModel.ReadOnlyObservableCollection(Of FunktionsCommand)(_objBelegartAbschlussCommands)
#End Region


#Region "Contruktor"
    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase, ByVal FunktionsButtonEbene As FunktionsButtonEbene)
        MyBase.New(CurrentClient)
        Initialize(FunktionsButtonEbene)
    End Sub

#End Region

#Region "Overrides"
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Any level other than PositionsEbene or Gesamtebene, such as None, leaves the user command
    ''' list empty.
    ''' </summary>
    Private Sub Initialize(ByVal FunktionsButtonEbene As FunktionsButtonEbene)
        _objFunktionsButtonEbene = FunktionsButtonEbene

        Select Case _objFunktionsButtonEbene
            Case FunktionsButtonEbene.PositionsEbene
                For Each objButton As IFunktionsButton In Client.TABLETViewSteuerung.BenutzerFunktionsButtons_Positionsebene
                    ' Each command routes its click back into this class's FunktionAusfuehren
                    ' override.
                    _objBenutzerFunktionsCommands.Add(New FunktionsCommand(objButton, Sub(x) FunktionAusfuehren(x)))
                Next

            Case FunktionsButtonEbene.Gesamtebene
                For Each objButton As IFunktionsButton In Client.TABLETViewSteuerung.BenutzerFunktionsButtons_Gesamtebene
                    _objBenutzerFunktionsCommands.Add(New FunktionsCommand(objButton, Sub(x) FunktionAusfuehren(x)))
                Next
        End Select

        CheckButtonState()

        ' The second row is refreshed only when Abschluss has become true, not when it is reset.
        AddHandler Client.AbschlussChanged, Sub(sender, e)
                                                If Client.Abschluss Then
                                                    CheckButtonState()
                                                End If
                                            End Sub

        AddHandler Client.ZahlungsmittelInitialized, Sub(sender, e) CheckButtonState()

    End Sub

    Public Sub CloseToogleButton()
        RaiseEvent CommandKlicked(Me, New EventArgs)
    End Sub

    Public Sub CheckButtonState()
        ' Clearing before re-adding keeps repeated calls from duplicating buttons.
        _objBelegartAbschlussCommands.Clear()

        ' Only the three listed receipt types are kept; every other closing choice is left out of
        ' the second row.
        For Each objButton As IFunktionsButton_BelegArt_AbschlussAuswahl In Client.BelegArt_AbschlussAuswahl.Where(Function(b) b.BelegArtType = BelegArtType.Trainingsbuchung Or b.BelegArtType = BelegArtType.Eigenverbrauch Or b.BelegArtType = BelegArtType.Werbungskosten)
            _objBelegartAbschlussCommands.Add(New FunktionsCommand(objButton, Sub(x) FunktionAusfuehren(x)))
        Next
        ' Change is signalled for the visibility property because it depends on the count just
        ' rebuilt.
        OnPropertyChanged(NameOf(CommandZeile2Visibility))
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property BenutzerFunktionsCommands As ObjectModel.ReadOnlyObservableCollection(Of FunktionsCommand)
        Get
            Return _objBenutzerFunktionsCommandsReadonly
        End Get
    End Property

    Public ReadOnly Property BelegartAbschlussCommands As ObjectModel.ReadOnlyObservableCollection(Of FunktionsCommand)
        Get
            Return _objBelegartAbschlussCommandsReadonly
        End Get
    End Property

    ''' <summary>
    ''' The second row is visible only at Gesamtebene with at least one closing command. For
    ''' example, Gesamtebene with 0 commands, PositionsEbene, or None all give Collapsed.
    ''' </summary>
    Public ReadOnly Property CommandZeile2Visibility As Windows.Visibility
        Get
            Select Case _objFunktionsButtonEbene
                Case FunktionsButtonEbene.PositionsEbene
                    Return Windows.Visibility.Collapsed

                Case FunktionsButtonEbene.Gesamtebene
                    If _objBelegartAbschlussCommands.Count > 0 Then Return Windows.Visibility.Visible
            End Select

            Return Windows.Visibility.Collapsed
        End Get
    End Property

#End Region


#Region "Commands"
#End Region

#Region "public Functions"
#End Region

#Region "Overridable Functions"

    ''' <summary>
    ''' This is an Async Sub, so callers continue before EingabeBestaetigen finishes.
    ''' </summary>
    Protected Overrides Async Sub FunktionAusfuehren(Of T As {IFunktionsButton})(ByVal Funktion As T)
        RaiseEvent CommandKlicked(Me, New EventArgs)

        Select Case Funktion.Type
            Case FunktionsType.Zahlungsmittel
                ' A Zahlungsmittel button of any other class does nothing here and is not passed
                ' to the base class.
                If GetType(FunktionsButton_BelegArt_AbschlussAuswahl).IsAssignableFrom(Funktion.GetType()) Then
                        Dim objFunktionsButtonBelegArtAbschlussAuswahl As FunktionsButton_BelegArt_AbschlussAuswahl = TryCast(Funktion, FunktionsButton_BelegArt_AbschlussAuswahl)
                        If objFunktionsButtonBelegArtAbschlussAuswahl Is Nothing Then Return
                        Select Case objFunktionsButtonBelegArtAbschlussAuswahl.BelegArtType
                            Case BelegArtType.Trainingsbuchung
                                ' A training booking is refused with a message while closing
                                ' payment is not possible, and the previous selection stays.
                                If Not Client.ZahlungsAbschlussMoeglich Then
                                    CacheContainer.UIFunctions.ShowMessageBox("Eingabe ist ungültig!")
                                    Return
                                End If
                        End Select

                        Client.SelectedBelegArt_AbschlussAuswahl = objFunktionsButtonBelegArtAbschlussAuswahl
                End If

            Case FunktionsType.MWSt
                'Auch jede andere Funktion (wie Betrag) muss auf den DBL und dann als letztes auf den Butten ausgeführt werden
                If Not (Client.AktuellePosition.PlatzhalterNeu Or Client.AktuellePosition.NurText) Then
                    MyBase.FunktionAusfuehren(Funktion)
                    Await Client.EingabeBestaetigen()
                End If

            Case FunktionsType.Nullbeleg, FunktionsType.Rabatt
                ' A zero-value receipt or a discount on a receipt with 0 positions is ignored, and
                ' input mode does not change.
                If Client.Beleg.AnzahlPositionen = 0 Then Return
                MyBase.FunktionAusfuehren(Funktion)

                ' On the total level the input function returns to payment once the function has
                ' run.
                If _objFunktionsButtonEbene = FunktionsButtonEbene.Gesamtebene Then
                    Client.TABLETViewSteuerung.SetAktuelleEingabefunktion(FunktionsType.Zahlungsmittel)
                End If

            Case Else
                '' Ab hier geht es mit cmbd weiter, wenn alle echten funktionen erledigt sind
                MyBase.FunktionAusfuehren(Funktion)

                If _objFunktionsButtonEbene = FunktionsButtonEbene.Gesamtebene Then
                    Client.TABLETViewSteuerung.SetAktuelleEingabefunktion(FunktionsType.Zahlungsmittel)
                End If
        End Select


    End Sub

#End Region

End Class
End Namespace

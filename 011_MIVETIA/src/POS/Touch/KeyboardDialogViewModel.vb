' Backs an on-screen keyboard dialog that keeps the typed text in its own field instead of on the
' client. The four-argument constructor sets the title, starting text, length limit and the
' confirm and cancel commands. The one-argument constructor only builds the key commands and
' leaves the input line and cancel button collapsed. Confirming, cancelling, Enter and Escape
' either drive the client's product detail search or raise EingabeTextUebernehmen and close,
' depending on the client's current input function. Keys are laid out by KeyboardViewModel's
' shared generator in dialog mode.
Imports MIVETIA.POS.Client
Imports MIVETIA.POS.Touch
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace POS.Touch
    Public Class KeyboardDialogViewModel
        Inherits POSViewModelBase

        Implements IKeyboardViewModel

        ''' <summary>
        ''' Creates one KeyboardCommand per key of the current virtual keyboard, with no client
        ''' attached. Title, text and both function commands stay unset in this variant.
        ''' </summary>
        Public Sub New(ByVal CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)

            For Each k As IVirtualKey In VirtualKeyboard.CurrentKeyboard.GetKeys()
                KeyboardCommands.Add(New KeyboardCommand(Nothing, k))
            Next
        End Sub

        ''' <summary>
        ''' MaxLength is only stored and exposed for binding; nothing in this class checks
        ''' EingabeText against it.
        ''' </summary>
        Public Sub New(ByVal EingabeTitel As String, ByVal EingabeText As String, ByVal MaxLength As Integer, ByVal CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)

            _strEingabeTitel = EingabeTitel
            _strEingabeText = EingabeText
            _objEingabeZeileVisibility = Visibility.Visible
            _intMaxLength = MaxLength

            ' Both buttons route to DialogFunktionAusfuehren, which tells confirm from cancel by
            ' the button's FunktionsType.
            Me.EingabeBestaetigenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeBestaetigen, "EINGABE", "Bestätigen"), AddressOf DialogFunktionAusfuehren)
            Me.EingabeAbbrechenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeAbbrechen, "EINGABE", "Abbrechen"), AddressOf DialogFunktionAusfuehren)
            _objEingabeAbbrechenCommand_Visibility = Visibility.Visible

            For Each k As IVirtualKey In VirtualKeyboard.CurrentKeyboard.GetKeys()
                KeyboardCommands.Add(New KeyboardCommand(Nothing, k))
            Next
        End Sub

        Public Property EingabeBestaetigenCommand As FunktionsCommand Implements IKeyboardViewModel.EingabeBestaetigenCommand
        Public Property EingabeAbbrechenCommand As FunktionsCommand Implements IKeyboardViewModel.EingabeAbbrechenCommand
        Public Property NurTextCommand As Command

        ''' <summary>
        ''' Defaults to True, which lets TextMehrzeilig follow the register setting; when False,
        ''' TextMehrzeilig reports False.
        ''' </summary>
        Public Property TextMehrzeiligNichtVonEinstellung As Boolean = True

        Private _intMaxLength As Integer = 0
        Public ReadOnly Property MaxLength As Integer
            Get
                Return _intMaxLength
            End Get
        End Property

        ''' <summary>
        ''' In the product detail search, confirming hands the text to the client as the search
        ''' parameter and runs the function through the base FunktionAusfuehren, and the dialog
        ''' stays open. Otherwise confirming raises EingabeTextUebernehmen before Close, so
        ''' subscribers can still read EingabeText.
        ''' </summary>
        Public Sub DialogFunktionAusfuehren(ByVal Funktion As IFunktionsButton)

            If Funktion.Type = FunktionsType.EingabeBestaetigen Then

                If Client.AktuelleEingabeFunktion_Readonly = FunktionsType.ProduktDetailSuche Then
                    Client.EingabeSuchparameterFuerArtikelgruppen = EingabeText
                    FunktionAusfuehren(Funktion)
                Else
                    'Eingegebenen Text übernehmen
                    RaiseEvent EingabeTextUebernehmen(Me, New EventArgs)
                End If

            End If
            If Funktion.Type = FunktionsType.EingabeAbbrechen Then
                FunktionAusfuehren(Me.EingabeAbbrechenCommand.Funktion)
            End If

            ' The input function is read again after the function has run, so if running it moved
            ' the client away from ProduktDetailSuche the dialog closes here. A cancel outside the
            ' search closes without raising EingabeTextUebernehmen.
            If Not Client.AktuelleEingabeFunktion_Readonly = FunktionsType.ProduktDetailSuche Then
                Close(False)
            End If
        End Sub


        Private _strEingabeTitel As String
        Public ReadOnly Property EingabeTitel As String Implements IKeyboardViewModel.EingabeTitel
            Get
                Return _strEingabeTitel
            End Get
        End Property

        Private _strEingabeText As String
        Public Property EingabeText As String Implements IKeyboardViewModel.EingabeText
            Get
                Return _strEingabeText
            End Get
            Set(ByVal value As String)
                ' The text stays local, so it reaches the caller only through
                ' EingabeTextUebernehmen or the search parameter.
                _strEingabeText = value
                OnPropertyChanged("EingabeText")
            End Set
        End Property

        Public ReadOnly Property TextMehrzeilig As Boolean
            Get
                If TextMehrzeiligNichtVonEinstellung Then
                    Return Client.EinstellungenKassa.TextMehrzeilig
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Wrapping and height are fixed to the single-line values of KeyboardViewModel (NoWrap,
        ''' 42.46), even when TextMehrzeilig reports True.
        ''' </summary>
        Public ReadOnly Property TextWrap As TextWrapping
            Get
                Return TextWrapping.NoWrap
            End Get
        End Property

        Public ReadOnly Property TextboxHeight As Decimal
            Get
                Return 42.46D
            End Get
        End Property


        ''' <summary>
        ''' Dialog = True hides the keyboard-exit key and omits the product search and take-text
        ''' button row, whose bindings this class could not satisfy.
        ''' </summary>
        Public Sub GenerateVirtualKeyboard(ByVal ContainerElement As StackPanel) Implements IKeyboardViewModel.GenerateVirtualKeyboard
            KeyboardViewModel.GenerateVirtualKeyboardShared(ContainerElement, KeyboardCommands, True)
        End Sub

        ''' <summary>
        ''' Buttons bind to entries by index ("KeyboardCommands[n]"), so the list must not be
        ''' reordered after the keyboard has been generated.
        ''' </summary>
        Private _objKeyboardCommands As New List(Of KeyboardCommand)
        Public ReadOnly Property KeyboardCommands As List(Of KeyboardCommand)
            Get
                Return _objKeyboardCommands
            End Get
        End Property

        Public Event EingabeTextUebernehmen(ByVal sender As Object, ByVal e As System.EventArgs)

        Private _objEingabeZeileVisibility As Visibility = Visibility.Collapsed
        Public ReadOnly Property EingabeZeileVisibility As Visibility Implements IKeyboardViewModel.EingabeZeileVisibility
            Get
                Return _objEingabeZeileVisibility
            End Get
        End Property

        Private _objEingabeAbbrechenCommand_Visibility As Visibility = Visibility.Collapsed
        Public ReadOnly Property EingabeAbbrechenCommand_Visibility As Visibility Implements IKeyboardViewModel.EingabeAbbrechenCommand_Visibility
            Get
                Return _objEingabeAbbrechenCommand_Visibility
            End Get
        End Property

        Public ReadOnly Property Beschr_Text_Visibility As Visibility Implements IKeyboardViewModel.Beschr_Text_Visibility
            Get
                Return Visibility.Collapsed
            End Get
        End Property

        ''' <summary>
        ''' Enter during the product detail search is marked handled and runs the confirm function
        ''' without closing; otherwise Enter takes over the text and closes, leaving the event
        ''' unhandled. Escape is always marked handled and either runs the cancel function or closes
        ''' without raising EingabeTextUebernehmen.
        ''' </summary>
        Public Sub KeyDown_Delegate(sender As Object, e As System.Windows.Input.KeyEventArgs)
            If e.Key = System.Windows.Input.Key.Enter Then
                If Client.AktuelleEingabeFunktion_Readonly = FunktionsType.ProduktDetailSuche Then
                    e.Handled = True
                    Client.EingabeSuchparameterFuerArtikelgruppen = EingabeText
                    FunktionAusfuehren(Me.EingabeBestaetigenCommand.Funktion)
                Else
                    RaiseEvent EingabeTextUebernehmen(Me, New EventArgs)
                    Close(False)
                End If
            ElseIf e.Key = System.Windows.Input.Key.Escape Then
                e.Handled = True
                If Client.AktuelleEingabeFunktion_Readonly = FunktionsType.ProduktDetailSuche Then
                    FunktionAusfuehren(Me.EingabeAbbrechenCommand.Funktion)
                Else
                    Close(False)
                End If
            End If
        End Sub
    End Class
End Namespace

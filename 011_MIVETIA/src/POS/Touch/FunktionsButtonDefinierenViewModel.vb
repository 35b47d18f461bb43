' Dialog for configuring a function button held by a FunktionsButtonDefinitionClient. One command
' opens a text keyboard for the caption, another opens a numeric keypad for the decimal value with
' a title chosen by button type, and a third saves through the client and closes. Both input
' dialogs write their result straight back into Client.FunktionsButton through an
' EingabeTextUebernehmen handler. The client is disposed when the window closes.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Input
Namespace POS.Touch
Public Class FunktionsButtonDefinierenViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.FunktionsButtonDefinitionClient)
        MyBase.New()
        SpeichernCommand = New Command(AddressOf Speichern)
        NumericKeyPadCommand = New Command(AddressOf NumericKeyPad_View_Delegate)
        TastaturCommand = New Command(AddressOf Tastatur)
        _objClient = CurrentClient
        Titel = "Funktions-Button definieren"
    End Sub
    Private _SpeichernCommand As Command
    Private _NumericKeyPadCommand As Command
    Private _TastaturCommand As Command

    Public Property SpeichernCommand As Command
        Get
            Return _SpeichernCommand
        End Get
        Set(value As Command)
            _SpeichernCommand = value
        End Set
    End Property

    Private _objClient As MIVETIA.POS.Client.FunktionsButtonDefinitionClient = Nothing
    Public ReadOnly Property Client As MIVETIA.POS.Client.FunktionsButtonDefinitionClient
        Get
            Return _objClient
        End Get
    End Property

    ''' <summary>
    ''' Upper limit handed to the numeric keypad as its maximum value.
    ''' </summary>
    Private Const _intNumericMaxValue As Integer = 999999
    Public ReadOnly Property NumericMaxValue As Integer
        Get
            Return _intNumericMaxValue
        End Get
    End Property

    Public Property NumericKeyPadCommand As Command
        Get
            Return _NumericKeyPadCommand
        End Get
        Set(value As Command)
            _NumericKeyPadCommand = value
        End Set
    End Property

    Public Property TastaturCommand As Command
        Get
            Return _TastaturCommand
        End Get
        Set(value As Command)
            _TastaturCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Disposes the client passed to the constructor, so nothing may use Client after the window
    ''' has closed.
    ''' </summary>
    Private Sub FunktionsButtonDefinierenViewModel_WindowClosed(sender As Object, e As EventArgs) Handles MyClass.WindowClosed
        Me.Client.Dispose()
    End Sub




    Private Async Sub Tastatur()
        ' The keyboard opens with the button's current caption and uses the POS client held by the
        ' definition client.
        Dim objKeyboardDialogViewModel As KeyboardDialogViewModel = New KeyboardDialogViewModel("Text:", Me.Client.FunktionsButton.HeaderText, 10, Me.Client.POSClient)
        objKeyboardDialogViewModel.Titel = "Funktions-Button definieren"
        ' The lambda copies the entered text into HeaderText only when the keyboard raises
        ' EingabeTextUebernehmen, so the caption stays unchanged if the dialog closes without that
        ' event.
        AddHandler objKeyboardDialogViewModel.EingabeTextUebernehmen, Sub(sender As Object, e As EventArgs)
                                                                          Me.Client.FunktionsButton.HeaderText = objKeyboardDialogViewModel.EingabeText
                                                                      End Sub
        Await KeyboardWindow.ShowKeyboardWindow(objKeyboardDialogViewModel)
    End Sub

    Private Async Sub NumericKeyPad_View_Delegate()
        ' Default title, which any type not listed below keeps. For example, GesamtRabattBetrag
        ' gives "Ges.Rab. €:".
        Dim strTitel As String = "Rabatt %:"

        Select Case Me.Client.FunktionsButton.Type
            Case FunktionsType.PositionsRabattBetrag
                strTitel = "Rabatt €:"
            Case FunktionsType.GesamtRabattBetrag
                strTitel = "Ges.Rab. €:"
            Case FunktionsType.GesamtRabattProzent
                strTitel = "Ges.Rab. %:"
        End Select

        ' The keypad opens with the current decimal value as text and NumericMaxValue as its
        ' limit.
        Dim objNumericKeyPadDialogViewModel As NumericKeyPadDialogViewModel = New NumericKeyPadDialogViewModel(strTitel, Me.Client.FunktionsButton.UserDataDecimalValue.ToString, Me.NumericMaxValue, False)
        objNumericKeyPadDialogViewModel.Titel = "Funktions-Button definieren"
        AddHandler objNumericKeyPadDialogViewModel.EingabeTextUebernehmen, Sub(sender As Object, e As EventArgs)
                                                                               ' CType converts the keypad text to Decimal, so the
                                                                               ' entered string must read as a number.
                                                                               Me.Client.FunktionsButton.UserDataDecimalValue = CType(objNumericKeyPadDialogViewModel.EingabeText, Decimal)
                                                                           End Sub
        Await NumericKeyPadWindow.ShowNumericKeyPadWindow(objNumericKeyPadDialogViewModel)
    End Sub

    Public Overridable Async Sub Speichern()
        ' Close runs only after the awaited save completes without an exception. On failure the
        ' message is shown and the dialog stays open.
        Try
            Await Me.Client.Speichern()
            Me.Close(False)
        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub
End Class
End Namespace

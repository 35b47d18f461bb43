' Drives the touch input area of the point-of-sale screen, where the customer's input is entered
' and confirmed. The constructor takes the client from its caller, builds a numeric keypad and one
' command for each fixed input function. It also adds one command for each of the client's user
' buttons whose Flag is 0. Every button press is routed through the overridden FunktionAusfuehren,
' which opens the account selection dialog outside admin mode and validates the input text before
' a confirmation. Admin mode changes on the client switch unassigned user buttons between None and
' Platzhalter, and the Enter key runs the same validate-then-confirm path as the confirm button.
Imports System.Collections
Imports System.Collections.Generic
Imports MIVETIA.POS.Client
Imports System.Windows.Threading
Imports System.Windows

Namespace POS.Touch
''' <summary>
''' Listenanzeige der Eingabe des Kunden
''' </summary>
Public Class EingabeBereichViewModel
    Inherits POSViewModelBase

#Region "Member & Properties"

    ''' <summary>
    ''' Created once in the constructor from the base class's client, so it shares that client with
    ''' the commands below.
    ''' </summary>
    Private _NumericKeyPad As NumericKeyPadViewModel
    Public Property NumericKeyPad() As NumericKeyPadViewModel
        Get
            Return _NumericKeyPad
        End Get
        Set(ByVal value As NumericKeyPadViewModel)
            _NumericKeyPad = value
        End Set
    End Property


    Private _ProduktEingebenCommand As FunktionsCommand
    Public Property ProduktEingebenCommand() As FunktionsCommand
        Get
            Return _ProduktEingebenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _ProduktEingebenCommand = value
        End Set
    End Property

    Private _TextEingebenCommand As FunktionsCommand
    Public Property TextEingebenCommand() As FunktionsCommand
        Get
            Return _TextEingebenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _TextEingebenCommand = value
        End Set
    End Property

    Private _MengeEingebenCommand As FunktionsCommand
    Public Property MengeEingebenCommand() As FunktionsCommand
        Get
            Return _MengeEingebenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _MengeEingebenCommand = value
        End Set
    End Property

    Private _PreisEingebenCommand As FunktionsCommand
    Public Property PreisEingebenCommand() As FunktionsCommand
        Get
            Return _PreisEingebenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _PreisEingebenCommand = value
        End Set
    End Property

    Private _KeyboardAnzeigenCommand As FunktionsCommand
    Public Property KeyboardAnzeigenCommand() As FunktionsCommand
        Get
            Return _KeyboardAnzeigenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _KeyboardAnzeigenCommand = value
        End Set
    End Property

    Private _GesamtRabattBetragCommand As FunktionsCommand
    Public Property GesamtRabattBetragCommand() As FunktionsCommand
        Get
            Return _GesamtRabattBetragCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _GesamtRabattBetragCommand = value
        End Set
    End Property

    Private _GesamtRabattProzentCommand As FunktionsCommand
    Public Property GesamtRabattProzentCommand() As FunktionsCommand
        Get
            Return _GesamtRabattProzentCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _GesamtRabattProzentCommand = value
        End Set
    End Property

    Private _EingabeLoeschenCommand As FunktionsCommand
    Public Property EingabeLoeschenCommand() As FunktionsCommand
        Get
            Return _EingabeLoeschenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _EingabeLoeschenCommand = value
        End Set
    End Property

    Private _ZeichenLoeschenCommand As FunktionsCommand
    Public Property ZeichenLoeschenCommand() As FunktionsCommand
        Get
            Return _ZeichenLoeschenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _ZeichenLoeschenCommand = value
        End Set
    End Property

    Private _PositionsRabattBetragCommand As FunktionsCommand
    Public Property PositionsRabattBetragCommand() As FunktionsCommand
        Get
            Return _PositionsRabattBetragCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _PositionsRabattBetragCommand = value
        End Set
    End Property

    Private _PositionsRabattProzentCommand As FunktionsCommand
    Public Property PositionsRabattProzentCommand() As FunktionsCommand
        Get
            Return _PositionsRabattProzentCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _PositionsRabattProzentCommand = value
        End Set
    End Property

    Private _EingabeBestaetigenCommand As FunktionsCommand
    Public Property EingabeBestaetigenCommand() As FunktionsCommand
        Get
            Return _EingabeBestaetigenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _EingabeBestaetigenCommand = value
        End Set
    End Property

    ''' <summary>
    ''' The input line's close button: hides the keyboards (FunktionsType.EingabeAbbrechen).
    ''' </summary>
    Public Property EingabeAbbrechenCommand As FunktionsCommand

    ''' <summary>
    ''' Filled only in the constructor; the read-only property hands out this same list instance, so
    ''' bindings keep one list for the life of the view model.
    ''' </summary>
    Private _objBenutzerFunktionsCommands As New System.Collections.Generic.List(Of FunktionsCommand)
    Public ReadOnly Property BenutzerFunktionsCommands() As System.Collections.Generic.List(Of FunktionsCommand)
        Get
            Return Me._objBenutzerFunktionsCommands
        End Get
    End Property

#End Region

#Region "Construction and Initializing"

    ''' <summary>
    ''' Client, CreateFunktionsCommand and the base FunktionAusfuehren come from POSViewModelBase,
    ''' which receives CurrentClient here, so they are usable for the rest of the constructor.
    ''' </summary>
    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)

        NumericKeyPad = New NumericKeyPadViewModel(Me.Client, False, True)

        ' Each fixed command wraps exactly one FunktionsType, and the view binds each button to
        ' its matching property.
        ProduktEingebenCommand = CreateFunktionsCommand(FunktionsType.ProduktEingeben)
        TextEingebenCommand = CreateFunktionsCommand(FunktionsType.TextEingeben)
        MengeEingebenCommand = CreateFunktionsCommand(FunktionsType.MengeEingeben)
        PreisEingebenCommand = CreateFunktionsCommand(FunktionsType.PreisEingeben)
        KeyboardAnzeigenCommand = CreateFunktionsCommand(FunktionsType.KeyboardAnzeigen)
        GesamtRabattBetragCommand = CreateFunktionsCommand(FunktionsType.GesamtRabattBetrag)
        GesamtRabattProzentCommand = CreateFunktionsCommand(FunktionsType.GesamtRabattProzent)
        EingabeLoeschenCommand = CreateFunktionsCommand(FunktionsType.EingabeLoeschen)
        ZeichenLoeschenCommand = CreateFunktionsCommand(FunktionsType.ZeichenLoeschen)
        PositionsRabattBetragCommand = CreateFunktionsCommand(FunktionsType.PositionsRabattBetrag)
        PositionsRabattProzentCommand = CreateFunktionsCommand(FunktionsType.PositionsRabattProzent)
        EingabeBestaetigenCommand = CreateFunktionsCommand(FunktionsType.EingabeBestaetigen)
        EingabeAbbrechenCommand = CreateFunktionsCommand(FunktionsType.EingabeAbbrechen)

        'Vordefinierte Funktionsbuttons erzeugen
        Dim tmpfunktionsbuttons = (From b As IFunktionsButton In Client.BenutzerFunktionsButtons Where b.Flag = 0)
        ' Only buttons with Flag 0 become commands here. Each one is bound to FunktionAusfuehren,
        ' so a press runs through the override below and not straight into the base class.
        If tmpfunktionsbuttons.Count > 0 Then
            For Each btn As IFunktionsButton In tmpfunktionsbuttons
                BenutzerFunktionsCommands.Add(New FunktionsCommand(btn, AddressOf FunktionAusfuehren))
            Next
        End If

        ' The handler stays attached to the client for as long as the client raises the event. The
        ' None/Platzhalter switch runs on each change, not at construction.
        AddHandler CurrentClient.AdminModusChanged, AddressOf OnAdminModusChanged
    End Sub

#End Region


#Region " Handling of Commands "

    ''' <summary>
    ''' For example, pressing a KontoWaehlen button outside admin mode opens the account list and
    ''' returns without calling the base. In admin mode the same button falls through to the base
    ''' implementation.
    ''' </summary>
    Protected Overrides Sub FunktionAusfuehren(Of T As IFunktionsButton)(ByVal Funktion As T)
        ''Dialog 'Kontoauswahl zeigen
        If Not Client.AdminModus And Funktion.Type = FunktionsType.KontoWaehlen Then
            Dim objVM = New KontenlisteViewModel(Client)
            KontoWaehlenDialog(objVM)
            Return
        End If

        If Funktion.Type = FunktionsType.EingabeBestaetigen Then
            Try
                ' When Client.Abschluss is set, the input text check is skipped. Any exception
                ' from the check or from the base call is shown as an error message box and is not
                ' rethrown.
                If Not Client.Abschluss Then Client.Check_Eingabetext_IsValid()
                MyBase.FunktionAusfuehren(Funktion)
            Catch ex As Exception
                Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            End Try
        Else
            MyBase.FunktionAusfuehren(Funktion)
        End If


    End Sub

    ''' <summary>
    ''' The base admin handling always runs first. Only buttons marked BenutzerDefiniert then open
    ''' the definition dialog, using a definition client that Client builds for that button.
    ''' </summary>
    Protected Overrides Sub FunktionAusfuehrenAdminModus(ByVal Funktion As IFunktionsButton)
        MyBase.FunktionAusfuehrenAdminModus(Funktion)

        If Funktion.BenutzerDefiniert = True Then
            Dim objFBDC As FunktionsButtonDefinitionClient = Client.CreateFunktionsButtonDefinitionClient(Funktion)

            Dim objVM As New FunktionsButtonDefinierenViewModel(objFBDC)
            FunktionsbuttonDefinierenDialog(objVM)
        End If
    End Sub

#End Region


#Region " Handling of Admin Mode"


    ''' <summary>
    ''' Handles the AdminModusChanged-Event
    ''' </summary>
    Private Sub OnAdminModusChanged(ByVal Sender As Object, ByVal e As EventArgs)
        CheckUndefinierteButtons()
    End Sub

    ''' <summary>
    ''' Checks CommandBtns and changes State of undefined ones to placeholders,
    ''' this enables their faster identification if not really using admin mode
    ''' </summary>
    Private Sub CheckUndefinierteButtons()
        ' The type is changed on the Funktion objects of the existing commands, so the same
        ' buttons are updated in place and no commands are created or removed.
        If Client.AdminModus Then
            ' For example, an empty user button with type None is shown as Platzhalter while admin
            ' mode is on.
            For Each cmd As FunktionsCommand In From button As FunktionsCommand In BenutzerFunktionsCommands Where button.Funktion.Type = FunktionsType.None
                cmd.Funktion.Type = FunktionsType.Platzhalter
            Next
        Else
            ' Leaving admin mode turns every Platzhalter user button into None, including one that
            ' was already Platzhalter before admin mode began.
            For Each cmd As FunktionsCommand In From button As FunktionsCommand In BenutzerFunktionsCommands Where button.Funktion.Type = FunktionsType.Platzhalter
                cmd.Funktion.Type = FunktionsType.None
            Next
        End If
    End Sub

#End Region


#Region " DialogHandling"

    ''' <summary>
    ''' DialogHandling
    ''' </summary>
    ''' <param name="Vm">The VM.</param>
    Private Async Sub KontoWaehlenDialog(ByVal Vm As KontenlisteViewModel)
        ' Because this is Async Sub, FunktionAusfuehren returns as soon as the dialog is shown and
        ' does not wait for it to close.
        Await DialogWindow.ShowDialogWindow(Vm, New KontoAuswahlView)
    End Sub

    Private Async Sub WertgutscheinDialog(ByVal VM As WertgutscheinViewModel)
        Await DialogWindow.ShowDialogWindow(VM, New WertgutscheinView)
    End Sub

    Private Async Sub FormelEingebenDialog(ByVal VM As FormelEingebenDialogViewModel)
        Await DialogWindow.ShowDialogWindow(VM, New FormelEingebenDialogView)
    End Sub

    Private Async Sub FunktionsbuttonDefinierenDialog(ByVal VM As FunktionsButtonDefinierenViewModel)
        ' Opened from FunktionAusfuehrenAdminModus; like the other dialog helpers it is
        ' fire-and-forget for its caller.
        Await DialogWindow.ShowDialogWindow(VM, New FunktionsButtonDefinierenView)
    End Sub

#End Region

#Region "KeyboardEvents"

    ''' <summary>
    ''' Only Enter is handled, and e.Handled is left unchanged. Confirmation goes straight to
    ''' Client.EingabeBestaetigen instead of through EingabeBestaetigenCommand, with the same
    ''' Abschluss check as the button path.
    ''' </summary>
    Public Async Sub KeyDown_Delegate(sender As Object, e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key
            Case Windows.Input.Key.Enter
                ''Taste Enter zur Eingabebestätigung
                Try
                    If Not Client.Abschluss Then Client.Check_Eingabetext_IsValid()
                    ' The call is awaited inside the Try, so an exception thrown while confirming
                    ' also ends up in the error message box.
                    Await Client.EingabeBestaetigen()
                Catch ex As Exception
                    Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                End Try
        End Select


    End Sub
#End Region

End Class
End Namespace

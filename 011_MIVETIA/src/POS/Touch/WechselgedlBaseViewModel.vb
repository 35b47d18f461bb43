' Abstract base for change-money entry screens. The constructor builds a numeric keypad that
' shares the client, cancel and OK commands bound to abstract methods, and a backspace command
' that wraps a ZeichenLoeschen function button and dispatches to FunktionAusfuehren.
' KeyUp_Delegate maps Enter and Escape to the same OK and cancel methods, so the keyboard and the
' buttons follow one path.
Imports System.Windows.Input
Namespace POS.Touch
Public MustInherit Class WechselgedlBaseViewModel
    Inherits POSViewModelBase


    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase, ByVal WhiteBackground As Boolean)
        MyBase.New(CurrentClient)
        AbbrechenCommand = New Command(AddressOf Abbrechen)
        WechselgeldOKCommand = New Command(AddressOf WechselgeldOK)
        ' WhiteBackground is passed to the keypad unchanged; the subclass decides its value.
        NumericKeyPad = New NumericKeyPadViewModel(Me.Client, WhiteBackground, True)

        ' The button carries group Eingabe, type ZeichenLoeschen, label "Zeichen" and the
        ' Backspace.png icon, and running the command calls FunktionAusfuehren.
        ZeichenLoeschenCommand =
            New FunktionsCommand(
                New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.ZeichenLoeschen, "Zeichen", Nothing,
                                    "Backspace.png"),
                AddressOf FunktionAusfuehren)
    End Sub

    Private _ZeichenLoeschenCommand As FunktionsCommand
    Public Property ZeichenLoeschenCommand As FunktionsCommand
        Get
            Return _ZeichenLoeschenCommand
        End Get
        Set(ByVal value As FunktionsCommand)
            _ZeichenLoeschenCommand = value
        End Set
    End Property


    Public MustOverride Sub Abbrechen()
    Public MustOverride Sub WechselgeldOK()

    Private _NumericKeyPad As NumericKeyPadViewModel
    Public Property NumericKeyPad() As NumericKeyPadViewModel
        Get
            Return _NumericKeyPad
        End Get
        Set(ByVal value As NumericKeyPadViewModel)
            _NumericKeyPad = value
        End Set
    End Property


    Private _AbbrechenCommand As Command
    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property

    Private _WechselgeldOKCommand As Command
    Public Property WechselgeldOKCommand() As Command
        Get
            Return _WechselgeldOKCommand
        End Get
        Set(ByVal value As Command)
            _WechselgeldOKCommand = value
        End Set
    End Property

    Public Sub KeyUp_Delegate(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Handled is set before the call, so later key handlers skip this key even if the method
        ' throws. Keys other than Enter and Escape pass through untouched.
        If e.Key = Key.Enter Then
            e.Handled = True
            WechselgeldOK()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Abbrechen()
        End If
    End Sub

End Class
End Namespace

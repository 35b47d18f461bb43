' Runs the lock-screen dialog that keeps the till locked until a valid unlock code is entered
' through the numeric keypad or the physical keyboard. The confirm command and the Enter key both
' go through OK. OK asks the client to lift the lock and closes the dialog on success. On a wrong
' code it clears the input and counts the failure, and at the fifth failure it closes the dialog
' and opens the admin prompt instead. The cancel command and the Escape key only clear the typed
' code.
Imports MIVETIA.POS.Client
Imports System.ComponentModel
Imports System.Windows.Input
Imports MIVETIA.Caching.Client.CacheContainer

Namespace POS.Touch


Public Class KassaSperreViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Counts wrong codes for the lifetime of this dialog and is never reset.
    ''' </summary>
    Private _intCount As Integer = 0

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
        _objClient = CurrentClient
        Titel = "Kassa gesperrt"
        NumericKeyPad = New NumericKeyPadViewModel(Client, False, True)

        EingabeBestaetigenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeBestaetigen, "EINGABE", "Bestätigen"), AddressOf FunktionAusfuehren)
        EingabeAbbrechenCommand = New FunktionsCommand(New FunktionsButton(FunktionsGruppe.Eingabe, FunktionsType.EingabeAbbrechen, "EINGABE", "Abbrechen"), AddressOf FunktionAusfuehren)
    End Sub

    Public Property EingabeBestaetigenCommand As FunktionsCommand
    Public Property EingabeAbbrechenCommand As FunktionsCommand
    Public Property NumericKeyPad As NumericKeyPadViewModel

    Private _strSperrCodeEingabe As String = Nothing

    Public Property SperrCodeEingabe() As String
        Get
            Return _strSperrCodeEingabe
        End Get
        Set(ByVal Value As String)
            _strSperrCodeEingabe = Value

            ' Raising the change notification lets a bound input field show the cleared value when
            ' OK or cancel resets it.
            OnPropertyChanged("SperrCodeEingabe")
        End Set
    End Property

    Private _objClient As MIVETIA.POS.Client.POSClientBase = Nothing

    Public ReadOnly Property Client As MIVETIA.POS.Client.POSClientBase
        Get
            Return _objClient
        End Get
    End Property

    Private Sub OK()
        If Client.KassaSperreAufheben(SperrCodeEingabe, False) = False Then
            UIFunctions.ShowMessageBoxError("Der Code zum Entsperren ist falsch!")

            SperrCodeEingabe = Nothing

            _intCount += 1

            ' The check is equality, so the admin hand-over happens at exactly the fifth wrong
            ' code (count 4 becomes 5), not on later ones.
            If _intCount = 5 Then
                Try
                    ' The lock dialog is closed first and then the admin prompt is opened; an
                    ' error from either step is shown as a message instead of being raised.
                    Close(False)

                    Client.AdminViewSteuerung.AdminEingabeaufforderungAnzeigen(MIVETIA.POS.Client.AdminViewEingabeSteuerung.AdminViewFunktion.KassaSperreAufheben)

                Catch ex As System.Exception
                    UIFunctions.ShowMessageBoxError(ex.Message)
                End Try
            End If

            Exit Sub
        End If

        Close(False)
    End Sub

    ''' <summary>
    ''' Both keypad commands share this handler and branch on the button's type.
    ''' </summary>
    Private Sub FunktionAusfuehren(ByVal Funktion As IFunktionsButton)
        If Funktion.Type = FunktionsType.EingabeBestaetigen Then OK()
        If Funktion.Type = FunktionsType.EingabeAbbrechen Then SperrCodeEingabe = String.Empty
    End Sub

    ''' <summary>
    ''' Escape behaves like the cancel command and Enter like the confirm command.
    ''' </summary>
    Public Sub KeyDown_Delegate(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key
            Case Key.Escape
                SperrCodeEingabe = String.Empty
            Case Key.Enter
                OK()
        End Select
    End Sub


End Class
End Namespace

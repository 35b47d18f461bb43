Imports MIVETIA.POS.Client
Imports MIVETIA.Input

Namespace POS.Touch
    Public Class FunktionsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Callback supplied at construction; Execute hands it the stored button for every type
        ''' except character delete, so it may stay unused for such buttons.
        ''' </summary>
        Private _objAction As Action(Of IFunktionsButton) = Nothing
        Private _objFunktion As IFunktionsButton = Nothing
        Public ReadOnly Property Funktion As IFunktionsButton
            Get
                Return _objFunktion
            End Get
        End Property

        ''' <summary>
        ''' Both values are stored as given, without checks.
        ''' </summary>
        Public Sub New(Funktion As IFunktionsButton, Action As Action(Of IFunktionsButton))
            _objAction = Action
            _objFunktion = Funktion
        End Sub

        ''' <summary>
        ''' Character delete is sent straight as Backspace and never reaches the action. Funktion
        ''' must not be Nothing.
        ''' </summary>
        Public Overrides Sub Execute(parameter As Object)
            ' The type is read on each call, so the branch follows the button's current type.
            If Me.Funktion.Type = FunktionsType.ZeichenLoeschen Then
                InputSimulator.SendKey(VirtualKeyCode.BACKSPACE)
            Else
                ' The stored button is passed, not the parameter, which is ignored in both
                ' branches.
                _objAction.Invoke(Me.Funktion)
            End If
        End Sub

    End Class
End Namespace

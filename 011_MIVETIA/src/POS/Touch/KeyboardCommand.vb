' A touch-keyboard command. When built with a virtual key, Execute handles three function codes
' itself (hide the keyboard, or raise one of two tablet-layout switch events) and passes any other
' key to the key's KeyPress. When built without a key, it moves focus back to the client's input
' text box and sends the command parameter as keystrokes.
Imports MIVETIA.POS.Client
Imports System.Windows.Input
Imports MIVETIA.Input

Namespace POS.Touch
    Public Class KeyboardCommand
        Inherits CommandBase

        Private _objClient As POSClientBase = Nothing

        Private _objVirtualKey As IVirtualKey = Nothing
        Public ReadOnly Property VirtualKey() As IVirtualKey
            Get
                Return _objVirtualKey
            End Get
        End Property

        ''' <summary>
        ''' Leaves both the client and the key as Nothing, so Execute takes the string-sending
        ''' branch.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Execute's function-key branches use the client directly, so a client must be supplied
        ''' together with the key.
        ''' </summary>
        Public Sub New(CurrentClient As POSClientBase, VirtualKey As IVirtualKey)
            _objClient = CurrentClient
            _objVirtualKey = VirtualKey
        End Sub

        Public Overrides Sub Execute(parameter As Object)
            If Me.VirtualKey IsNot Nothing Then
                If Me.VirtualKey.FunctionKeyCode = VirtualKeyCode.KeyboardExit Then
                    _objClient.KeyboardAnzeigen = False
                ElseIf Me.VirtualKey.FunctionKeyCode = VirtualKeyCode.SwitchTabletKeys Then
                    If _objClient.TABLETViewSteuerung IsNot Nothing Then _objClient.TABLETViewSteuerung.RaiseEventSwitchTabletKeys()
                ElseIf Me.VirtualKey.FunctionKeyCode = VirtualKeyCode.SwitchTabletZahlenSonderzeichen Then
                    If _objClient.TABLETViewSteuerung IsNot Nothing Then _objClient.TABLETViewSteuerung.RaiseEventSwitchZahlenSonderzeichen()
                Else
                    Me.VirtualKey.KeyPress()
                End If
            Else
                ' den Focus wieder auf das Eingabetextbox setzen
                If _objClient IsNot Nothing AndAlso GetType(POSClientBase).IsAssignableFrom(_objClient.GetType) Then _objClient.RaiseEventSetFocusEingabeText()
                ' The parameter must be a String (or Nothing), otherwise DirectCast throws
                ' InvalidCastException.
                SendInput.SendStringKeys(DirectCast(parameter, String))
            End If
        End Sub


    End Class
End Namespace

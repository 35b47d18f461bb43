' One key of an on-screen keyboard, placed by grid row, column and width. It has normal, Shift and
' AltGr texts, a string to send, an optional function key code and a reference to its keyboard.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IVirtualKey
        Inherits IImageContent

        ReadOnly Property Keyboard As IVirtualKeyboard

        ReadOnly Property GridRow As Integer
        ReadOnly Property GridCol As Integer
        ReadOnly Property Width As Integer

        Property Text As String

        ReadOnly Property TextShift As String
        ReadOnly Property TextAltGr As String

        ReadOnly Property SendString As String
        ReadOnly Property CaseSensitiveKey As Boolean

        ReadOnly Property FunctionKeyCode As MIVETIA.Input.VirtualKeyCode
        ReadOnly Property IsFunctionKey As Boolean

        Property Activated As Boolean

        ReadOnly Property Placeholder As Boolean

        ReadOnly Property Member As TabletKeyMembership

        Sub KeyPress()

    End Interface

End Namespace

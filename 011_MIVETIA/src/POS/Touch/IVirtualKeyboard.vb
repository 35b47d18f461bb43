' An on-screen keyboard that hands out its keys and reports whether Shift or AltGr is active.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IVirtualKeyboard
        Inherits IObjectBase

        Function GetKeys() As IEnumerable(Of IVirtualKey)

        ReadOnly Property ShiftActivated As Boolean
        ReadOnly Property AltGrActivated As Boolean

    End Interface

End Namespace

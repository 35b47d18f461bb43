' Button size read by IEinstellungenKassa.ButtonSize; None is the zero default.
Namespace POS.Touch
    Public Enum ButtonSizeType
        None
        Small
        Medium
        Large

    End Enum
End Namespace

' Discount kinds. The DescriptionAttribute texts hold the display symbols, and None has no
' description.
Imports System.ComponentModel

Namespace POS.Touch

    Public Enum RabattArt
        None = 0
        <Description("%")>
        Prozent = 1
        <Description("€")>
        Betrag = 2
    End Enum

End Namespace

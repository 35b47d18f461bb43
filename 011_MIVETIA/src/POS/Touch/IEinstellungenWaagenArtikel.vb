' WaagenArtikel settings: a use flag, Individuell, Integer LaengeEAN and Gewichtung, an Inhalt
' kind and a Minus flag.
Namespace POS.Touch
    Public Interface IEinstellungenWaagenArtikel
        Inherits IObjectBase

        Property WaagenArtikelVerwenden As Boolean

        Property Individuell As Boolean

        Property LaengeEAN As Integer

        Property Inhalt As InhaltWaagenArtikel

        Property Gewichtung As Integer

        Property Minus As Boolean

    End Interface
End Namespace

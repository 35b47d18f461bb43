Namespace POS.Touch

    ''' <summary>
    ''' Beschreibt welcher wert in die Menge und welcher in die Preis-Spalte geschrieben wird
    ''' </summary>
    Public Enum InhaltWaagenArtikel
        ''' <summary>
        ''' Preis in Spalte-Preis
        ''' Menge in Spalte-Menge
        ''' </summary>
        Preis = 0
        ''' <summary>
        ''' Preis in Spalte-Menge
        ''' Menge in Spalte-Preis
        ''' </summary>
        Menge = 1

        ''' <summary>
        ''' A third value beyond the two documented layouts; it has the value 2.
        ''' </summary>
        None = 2

    End Enum

End Namespace

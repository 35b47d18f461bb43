' Document types; the explicit values leave gaps, with 4 unused and Trainingsbuchung at 90.
Namespace POS.Touch
    Public Enum BelegArtType
        None
        Rechnung
        Lieferschein
        Eigenverbrauch
        Gutschrift = 5
        Werbungskosten = 6
        Trainingsbuchung = 90

    End Enum
End Namespace

' Two button levels plus None, implicitly numbered 0 to 2.
Namespace POS.Touch
    Public Enum FunktionsButtonEbene
        None
        PositionsEbene
        Gesamtebene

    End Enum
End Namespace

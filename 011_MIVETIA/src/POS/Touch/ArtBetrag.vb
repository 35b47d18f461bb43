' Amount kinds used by IBarEinlageEntnahme.ArtBetrag; None is the zero default.
Namespace POS.Touch
    Public Enum ArtBetrag
        None
        Bareinlage
        Barentnahme
        Privateinlage
        Privatentnahme

    End Enum
End Namespace

' Three-value category; lowercase none is 0, the default when unset.
Namespace POS.Touch
    Public Enum BelegartInfo
        none
        Barverkaeufe
        SonstigeEinnahmenAusgaben

    End Enum
End Namespace

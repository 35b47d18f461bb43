' Printer choice held by IEinstellungenTagesabschluss.DruckOption; None is the zero default.
Namespace POS.Touch
    Public Enum DruckOption
        None
        BondruckerLtKassa
        StandadDrucker

    End Enum
End Namespace

' Values for IVirtualKey.Member: None is 0 and the remaining groups are 1 to 5.
Namespace POS.Touch

    Public Enum TabletKeyMembership
        None = 0
        Buchstaben
        Zahlen
        Sonderzeichen
        ZahlenundSonderzeichen
        Uebergreifend
    End Enum

End Namespace

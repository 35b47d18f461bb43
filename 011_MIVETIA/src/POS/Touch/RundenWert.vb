' None is 99, so an unset field defaults to Ganze_Euro (0), not to None.
Namespace POS.Touch

    Public Enum RundenWert
        None = 99
        Ganze_Euro = 0
        Cent_10 = 1
    End Enum

End Namespace

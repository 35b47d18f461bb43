' Card formats, implicitly numbered 0 to 2 starting from None.
Namespace POS.Touch

    Public Enum StammkundenKarte

        None
        EAN13
        Sonstiger_Stichcode

    End Enum

End Namespace

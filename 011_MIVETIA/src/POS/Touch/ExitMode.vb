' Exit modes numbered 0 to 4, with None as the zero default.
Namespace POS.Touch
    Public Enum ExitMode
        None
        TouchAusblenden
        KassaSchliessen
        ProgrammBeenden
        AbbrechenWechselgeldBeiInitialize

    End Enum
End Namespace

' Price column used as the base, implicitly numbered 0 to 3 starting from None.
Namespace POS.Touch

    Public Enum PreisBasisSpalte
        None
        Einkaufspreis
        Bewetrungspreis
        StandardVerkaufspreis

    End Enum

End Namespace

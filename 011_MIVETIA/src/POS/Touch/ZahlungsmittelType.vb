Namespace POS.Touch

    Public Enum ZahlungsmittelType
        None = 0
        VISA = 1
        MasterCard = 2
        DinersClub = 3
        AmericanExpress = 4
        Maestro = 5

        ''' <summary>
        ''' Numbers are fixed; the nine free payment types use 81 to 89.
        ''' </summary>
        FreiDefinierbar1 = 81
        FreiDefinierbar2 = 82
        FreiDefinierbar3 = 83
        FreiDefinierbar4 = 84
        FreiDefinierbar5 = 85
        FreiDefinierbar6 = 86
        FreiDefinierbar7 = 87
        FreiDefinierbar8 = 88
        FreiDefinierbar9 = 89

        ''' <summary>
        ''' Values 90 to 99 are fixed special types, kept apart from the card types 1 to 5.
        ''' </summary>
        Verschiedene = 90 'Ersetzt in einem Ausdruck sämtliche Zahlungsarten die nicht markiert sind
        Quick = 91

        BKasse = 92 'BuchhalterKasse
        Bargeld = 93
        Gutschein = 94 'nur Bezahlung mit Gutschein, kein Gutscheinverkauf
        Gutschrift = 95
        PaymentTerminal = 96 'giropay, sepa
        WertGutschein = 97 'Gutscheinverkauf
        OffenerBetrag = 98
        Retourgeld = 99
        GeschenkkarteEinlösen = 100
        LoyalityEinlösen = 101
    End Enum

End Namespace

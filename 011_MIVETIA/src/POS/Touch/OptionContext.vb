' The first four values are implicitly 0 to 3, while the last two are fixed at 98 and 99.
Namespace POS.Touch

    Public Enum OptionContext
        none
        Anzeigen
        Speichern
        SpeichernDrucken

        AbschlussAnzeigen = 98
        Schliessen = 99
    End Enum

End Namespace

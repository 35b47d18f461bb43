' Groups for IFunktionsButton.Gruppe, numbered implicitly 0 to 9; the TABLET members are the last
' two.
Namespace POS.Touch
    Public Enum FunktionsGruppe
        None
        Funktion
        Eingabe
        PositionsBearbeitung
        PositionsRabatt
        MWSt
        BenutzerDefiniert
        Abschluss
        TABLETSteuerung
        TABLETPositionsBearbeitung

    End Enum
End Namespace

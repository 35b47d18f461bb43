' Values 0 to 2: none, ArtikelGruppe or PreisGruppe.
Namespace POS.Touch


    Public Enum Prozentgruppe

        None = 0
        ArtikelGruppe = 1
        PreisGruppe = 2

    End Enum

End Namespace
